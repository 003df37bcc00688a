/*
 * Wraps a Tin so its triangles can be read as a read-only list of Triangle, producing each
 * triangle only when asked. A triangle is made by taking the three corner indices from a
 * TriangleDefinition entry and looking them up in the Tin's Points collection. Because nothing is
 * stored, each access reads the Tin's current data; ToList is the one call that collects the
 * triangles into a list.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public class VirtualTriangleCollection : IReadOnlyList<Triangle>
    {
        /// <summary>
        /// Holds the wrapped Tin; the constructor refuses null, so later members dereference it
        /// without checks.
        /// </summary>
        private Tin _tin;

        public int Count => _tin.TriangleCount;

        public Triangle this[int index]
        {
            get
            {
                // The index is used unchecked, so TriangleDefinition alone decides what an
                // out-of-range index does.
                var t = _tin.TriangleDefinition[index];
                return new Triangle(
                    _tin.Points[t.p0],
                    _tin.Points[t.p1],
                    _tin.Points[t.p2]);
            }
        }

        public VirtualTriangleCollection(Tin tin)
        {
            _tin = tin ?? throw new ArgumentNullException(nameof(tin));
        }

        public IEnumerator<Triangle> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Triangle> GetEnumerator_Internal()
        {
            if (_tin.TriangleCount == 0)
                yield break;

            // The loop condition rereads TriangleCount each time, so a Tin changed mid-enumeration
            // alters how many triangles are yielded.
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                yield return new Triangle(
                    _tin.Points[t.p0],
                    _tin.Points[t.p1],
                    _tin.Points[t.p2]);
            }
        }

        public Triangle First()
        {
            var t = _tin.TriangleDefinition[0];
            return new Triangle(
                _tin.Points[t.p0],
                _tin.Points[t.p1],
                _tin.Points[t.p2]);
        }

        public Triangle Last()
        {
            // With zero triangles this index becomes -1, so Last relies on the Tin holding at
            // least one.
            var t = _tin.TriangleDefinition[_tin.TriangleCount - 1];
            return new Triangle(
                _tin.Points[t.p0],
                _tin.Points[t.p1],
                _tin.Points[t.p2]);
        }

        public List<Triangle> ToList()
        {
            // Capacity matches the count at call time, and later changes to the Tin's triangle set
            // do not reach this list.
            var l = new List<Triangle>(_tin.TriangleCount);
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                l.Add(new Triangle(
                    _tin.Points[t.p0],
                    _tin.Points[t.p1],
                    _tin.Points[t.p2]));
            }
            return l;
        }
    }
}
