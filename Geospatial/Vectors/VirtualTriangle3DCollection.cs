/*
 * Presents a Tin's triangles as a read-only list of Triangle3D without storing any of them. Each
 * access looks up the triangle's three corner indices in TriangleDefinition and builds a new
 * Triangle3D from the matching Point3D entries. Results therefore follow the Tin's current
 * contents, and only ToList gathers them into a separate list.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public class VirtualTriangle3DCollection : System.Collections.Generic.IReadOnlyList<Triangle3D>
    {
        /// <summary>
        /// This is the only state; it is set once in the constructor, which rejects null.
        /// </summary>
        private Tin _tin;

        public int Count => _tin.TriangleCount;

        public Triangle3D this[int index]
        {
            get
            {
                // The index goes straight to TriangleDefinition, so any range check comes from
                // that collection.
                var t = _tin.TriangleDefinition[index];
                return new Triangle3D(
                    _tin.Point3D[t.p0],
                    _tin.Point3D[t.p1],
                    _tin.Point3D[t.p2]);
            }
        }

        public VirtualTriangle3DCollection(Tin tin)
        {
            _tin = tin ?? throw new ArgumentNullException(nameof(tin));
        }

        public System.Collections.Generic.IEnumerator<Triangle3D> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private System.Collections.Generic.IEnumerator<Triangle3D> GetEnumerator_Internal()
        {
            if (_tin.TriangleCount == 0)
                yield break;

            // TriangleCount is reread on every pass, so triangles added or removed during
            // enumeration change how far the loop runs.
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                yield return new Triangle3D(
                    _tin.Point3D[t.p0],
                    _tin.Point3D[t.p1],
                    _tin.Point3D[t.p2]);
            }
        }

        public Triangle3D First()
        {
            var t = _tin.TriangleDefinition[0];
            return new Triangle3D(
                _tin.Point3D[t.p0],
                _tin.Point3D[t.p1],
                _tin.Point3D[t.p2]);
        }

        public Triangle3D Last()
        {
            // Index TriangleCount - 1 assumes at least one triangle; with none, this asks
            // TriangleDefinition for index -1.
            var t = _tin.TriangleDefinition[_tin.TriangleCount - 1];
            return new Triangle3D(
                _tin.Point3D[t.p0],
                _tin.Point3D[t.p1],
                _tin.Point3D[t.p2]);
        }

        public List<Triangle3D> ToList()
        {
            // Capacity is preset to the current count, and the list is filled once, so triangles
            // added to the Tin afterwards are not in it.
            var l = new List<Triangle3D>(_tin.TriangleCount);
            for (int i = 0; i < _tin.TriangleCount; i++)
            {
                var t = _tin.TriangleDefinition[i];
                l.Add(new Triangle3D(
                    _tin.Point3D[t.p0],
                    _tin.Point3D[t.p1],
                    _tin.Point3D[t.p2]));
            }
            return l;
        }
    }
}
