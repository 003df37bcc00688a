/*
 * Exposes a polyline's points as a read-only list of segments built on demand from consecutive
 * points. When the polyline is a Polygon, it adds a closing segment from the last point back to
 * the first; this choice is fixed at construction.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors.Polylines
{
    internal class VirtualSegmentCollection : IReadOnlyList<Segment>
    {
        private Polyline _pline;
        public readonly bool ConnectsEndToStart;


        public int Count => ConnectsEndToStart ? _pline.PointCount : _pline.PointCount - 1;


        public Segment this[int index]
        {
            get
            {
                var count = Count;

                // The last index of a closed collection wraps back to the first point, so index 3
                // of a 4-point polygon gives (p3, p0). Every other index pairs point index with
                // index + 1.
                if (ConnectsEndToStart && index == count - 1)
                    return new Segment(_pline[count - 1], _pline[0]);
                else
                    return new Segment(_pline[index], _pline[index + 1]);
            }
        }


        public VirtualSegmentCollection(Polyline pline)
        {
            _pline = pline ?? throw new ArgumentNullException(nameof(pline));
            ConnectsEndToStart = _pline is Polygon;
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
            var pts = _pline.Points;
            // Fewer than two points yield nothing, not even a closing segment.
            if (pts.Count < 2) yield break;

            for (var i = 0; i < pts.Count - 1; i++)
                yield return new Segment(pts[i], pts[i + 1]);

            if (ConnectsEndToStart) yield return new Segment(pts[Count - 1], pts[0]);
        }
    }
}
