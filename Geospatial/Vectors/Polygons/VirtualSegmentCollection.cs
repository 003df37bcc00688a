/*
 * Presents a list of polygons as one flat, read-only sequence of their segments, in input order,
 * without copying them. Count, the indexer and the enumerator each walk the held input list again
 * on every call.
 */
using System;
using System.Collections.Generic;


namespace Geospatial.Vectors.Polygons
{
    internal class VirtualSegmentCollection : IReadOnlyList<Segment>
    {
        private IList<Polygon> _inputs;


        public int Count
        {
            get
            {
                var ctr = 0;
                // Summed on every call; nothing is cached.
                for (var i = 0; i < _inputs.Count; i++) ctr += _inputs[i].SegmentCount;

                return ctr;
            }
        }

        public Segment this[int index]
        {
            get
            {
                var ctr = 0;
                var ct = _inputs.Count;
                for (var i = 0; i < ct; i++)
                {
                    var poly = _inputs[i];
                    var newCtr = ctr + poly.SegmentCount;
                    // Keeps a running offset. With polygons of 3 and 4 segments, index 5 skips the
                    // first polygon (3 is not above 5) and returns the second polygon's segment 5
                    // - 3 = 2.
                    if (newCtr > index) return poly.Segments[index - ctr];
                    ctr = newCtr;
                }

                // Reached when the index is at or past the total segment count.
                throw new ArgumentOutOfRangeException();
            }
        }


        public VirtualSegmentCollection(IList<Polygon> inputs)
        {
            _inputs = inputs ?? throw new ArgumentNullException(nameof(inputs));
        }


        public IEnumerator<Segment> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }


        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }


        private IEnumerator<Segment> GetEnumerator_Internal()
        {
            foreach (var p in _inputs)
            foreach (var s in p.Segments)
                yield return s;
        }
    }
}
