/*
 * Exposes a Tin's triangles as a read-only list of Triangle4D built on demand. Every indexer,
 * enumerator, First, Last and ToList call maps a TriangleDefinition entry's three indices into the
 * Tin's Point4D collection and constructs a fresh Triangle4D. Nothing is cached, so what is
 * returned reflects the Tin at the moment of the call.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public class VirtualTriangle4DCollection : IReadOnlyList<Triangle4D>
    {
        /// <summary>
        /// Assigned once by the constructor, which throws ArgumentNullException for null.
        /// </summary>
        private Tin _tin;

        public int Count => _tin.TriangleCount;

        public Triangle4D this[int index]
        {
            get
            {
                // No range check happens here; an out-of-range index fails or not according to
                // TriangleDefinition.
                var t = _tin.TriangleDefinition[index];
                return new Triangle4D(
                    _tin.Point4D[t.p0],
                    _tin.Point4D[t.p1],
                    _tin.Point4D[t.p2]);
            }
        }

        public VirtualTriangle4DCollection(Tin tin)
        {
            _tin = tin ?? throw new ArgumentNullException(nameof(tin));
        }

        public IEnumerator<Triangle4D> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Triangle4D> GetEnumerator_Internal()
        {
            if (_tin.TriangleCount == 0)
                yield break;

            // The bound is read from the Tin on each iteration rather than captured at the start.
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                yield return new Triangle4D(
                    _tin.Point4D[t.p0],
                    _tin.Point4D[t.p1],
                    _tin.Point4D[t.p2]);
            }
        }

        public Triangle4D First()
        {
            // Index 0 presumes a non-empty Tin; an empty one leaves the outcome to
            // TriangleDefinition.
            var t = _tin.TriangleDefinition[0];
            return new Triangle4D(
                _tin.Point4D[t.p0],
                _tin.Point4D[t.p1],
                _tin.Point4D[t.p2]);
        }

        public Triangle4D Last()
        {
            // The last triangle sits at TriangleCount - 1, which is -1 when the Tin has no
            // triangles.
            var t = _tin.TriangleDefinition[_tin.TriangleCount - 1];
            return new Triangle4D(
                _tin.Point4D[t.p0],
                _tin.Point4D[t.p1],
                _tin.Point4D[t.p2]);
        }

        public List<Triangle4D> ToList()
        {
            // The list is sized to the count at the time of the call and does not grow with later
            // additions to the Tin.
            var l = new List<Triangle4D>(_tin.TriangleCount);
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                l.Add(new Triangle4D(
                    _tin.Point4D[t.p0],
                    _tin.Point4D[t.p1],
                    _tin.Point4D[t.p2]));
            }
            return l;
        }
    }
}
