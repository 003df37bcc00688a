/*
 * Defines 3D and 4D straight segments between endpoints A and B, with derived bounds, signed
 * deltas, lengths, interpolation and projection to 2D. Two read-only list views turn a Polyline's
 * consecutive points into such segments on demand. The views store only the polyline and build
 * each segment when indexed or enumerated. When the polyline is a Polygon they add a closing
 * segment from the last point back to the first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;

namespace Geospatial.Vectors
{
    /// <summary>
    /// This is a value type, so copies are independent. Setting PointA or PointB through the
    /// ISegment interface acts on a boxed copy and leaves the original variable unchanged.
    /// </summary>
    [DebuggerDisplay(@"{DebuggerDisplay()},nq")]
    public struct Segment3D : ISegment<Point3D>
    {
        public const double DefaultEpsilon = 0.000001;
        public Point3D A; // First Point of Edge
        public Point3D B; // Second Point of Edge

        Point3D ISegment<Point3D>.PointA { get { return A; } set { A = value; } }
        Point3D ISegment<Point3D>.PointB { get { return B; } set { B = value; } }

        /// <summary>
        /// Axis-aligned bounds in plan, whatever the segment's direction.
        /// </summary>
        public double MinX => Math.Min(A.X, B.X);
        public double MaxX => Math.Max(A.X, B.X);
        public double MaxY => Math.Max(A.Y, B.Y);
        public double MinY => Math.Min(A.Y, B.Y);

        /// <summary>
        /// Signed from A to B, so Width and Height are negative for segments running toward smaller
        /// X or Y.
        /// </summary>
        public double DeltaX => B.X - A.X;
        public double DeltaY => B.Y - A.Y;
        public double DeltaZ => B.Z - A.Z;
        public double Width => DeltaX;
        public double Height => DeltaY;

        /// <summary>
        /// Plan length ignoring Z; Length3D includes it.
        /// </summary>
        public double Length2D => Vectors.Point.Distance(A.X, A.Y, B.X, B.Y);
        public double Length3D => Vectors.Point3D.Distance(A.X, A.Y, A.Z, B.X, B.Y, B.Z);

        /// <summary>
        /// Slope in plan. DeltaX 0 gives an infinite slope, or NaN when DeltaY is also 0.
        /// </summary>
        public double Slope => DeltaY / DeltaX;

        public Point3D MidPoint => PointAtFraction(0.5);

        public Segment3D(Point3D ptA, Point3D ptB)
        {
            A = ptA;
            B = ptB;
        }

        /// <summary>
        /// Linear interpolation: t = 0 gives A, t = 1 gives B, and other values of t extrapolate.
        /// Example: (0,0,0)→(4,8,2) at t = 0.25 gives (1,2,0.5).
        /// </summary>
        public Point3D PointAtFraction(double t)
        {
            return new Point3D
            (
                A.X + t * DeltaX,
                A.Y + t * DeltaY,
                A.Z + t * DeltaZ
            );
        }
        /// <summary>
        /// Drops Z.
        /// </summary>
        public Segment AsSegment2D()
        {
            return new Segment(A.AsPoint2D(), B.AsPoint2D());
        }
        
        private string DebuggerDisplay()
        {
            return string.Format("{0}->{1}", A, B);
        }
    }

    [DebuggerDisplay(@"{DebuggerDisplay(),nq}")]
    public struct Segment4D : ISegment<Point4D>
    {
        public const double DefaultEpsilon = 0.000001;
        public Point4D A; // First Point of Edge
        public Point4D B; // Second Point of Edge

        Point4D ISegment<Point4D>.PointA { get { return A; } set { A = value; } }
        Point4D ISegment<Point4D>.PointB { get { return B; } set { B = value; } }

        public double MinX => Math.Min(A.X, B.X);
        public double MaxX => Math.Max(A.X, B.X);
        public double MaxY => Math.Max(A.Y, B.Y);
        public double MinY => Math.Min(A.Y, B.Y);

        public double DeltaX => B.X - A.X;
        public double DeltaY => B.Y - A.Y;
        public double DeltaZ => B.Z - A.Z;
        public double DeltaM => B.M - A.M;
        public double Width => DeltaX;
        public double Height => DeltaY;

        public double Length2D => Vectors.Point.Distance(A.X, A.Y, B.X, B.Y);
        public double Length3D => Vectors.Point3D.Distance(A.X, A.Y, A.Z, B.X, B.Y, B.Z);
        /// <summary>
        /// Treats the M difference as a fourth axis.
        /// </summary>
        public double Length4D => Vectors.Point4D.Distance(A.X, A.Y, A.Z, A.M, B.X, B.Y, B.Z, B.M);

        public double Slope => DeltaY / DeltaX;
        public Point4D MidPoint => PointAtFraction(0.5);

        public Segment4D(Point4D ptA, Point4D ptB)
        {
            A = ptA;
            B = ptB;
        }
        /// <summary>
        /// Z and M become NaN, so DeltaZ, DeltaM and the Z and M of PointAtFraction are NaN for
        /// such a segment.
        /// </summary>
        public Segment4D(Segment seg)
        {
            A = new Point4D(seg.A, double.NaN, double.NaN);
            B = new Point4D(seg.B, double.NaN, double.NaN);
        }

        /// <summary>
        /// Returns a moved copy; this segment is unchanged.
        /// </summary>
        public Segment4D Translate(Vector vec)
        {
            return new Segment4D(A.Translate(vec), B.Translate(vec));
        }

        /// <summary>
        /// Interpolates M along with X, Y and Z using the same t.
        /// </summary>
        public Point4D PointAtFraction(double t)
        {
            return new Point4D
            (
                A.X + t * DeltaX,
                A.Y + t * DeltaY,
                A.Z + t * DeltaZ,
                A.M + t * DeltaM
            );
        }

        public Segment AsSegment2D()
        {
            return new Segment(A.AsPoint2D(), B.AsPoint2D());
        }

        private string DebuggerDisplay()
        {
            return string.Format("{0}->{1}", A, B);
        }
    }

    /// <summary>
    /// Segment i joins point i to point i + 1. Nothing is cached, so each access builds a new
    /// Segment3D from the polyline.
    /// </summary>
    public class VirtualSegment3DCollection : IReadOnlyList<Segment3D>
    {
        private Polyline _pline = null;
        public readonly bool ConnectsEndToStart = false;

        public int Count
        {
            get
            {
                // An open polyline of N points has N − 1 segments, while a polygon has N, the last
                // closing back to the first. Example: 4 points give 3 segments open and 4 as a
                // polygon.
                if (!ConnectsEndToStart)
                    return _pline.PointCount - 1;
                else
                    return _pline.PointCount;
            }
        }

        public Segment3D this[int index]
        {
            get
            {
                var ct = this.Count;
                // Taken only for a polygon's last index. With 4 points, index 3 gives point 3 →
                // point 0. Other indices go straight to the polyline's Point3D indexer.
                if (ConnectsEndToStart && index == ct - 1)
                    return new Segment3D(_pline.Point3D[ct - 1], _pline.Point3D[0]);
                else
                    return new Segment3D(_pline.Point3D[index], _pline.Point3D[index + 1]);
            }
        }

        public VirtualSegment3DCollection(Polyline pline)
        {
            if (pline == null)
                throw new System.ArgumentNullException(nameof(pline));

            _pline = pline;
            // True only when the polyline's runtime type is Polygon, and fixed for the life of the
            // view.
            ConnectsEndToStart = _pline is Polygon;
        }

        public IEnumerator<Segment3D> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Segment3D> GetEnumerator_Internal()
        {
            int ct = _pline.Count;
            // Fewer than two points yield nothing, even for a polygon, so no closing segment joins
            // a point to itself.
            if (ct < 2)
            {
                yield break;
            }
            for (int i = 0; i < ct - 1; i++)
            {
                yield return new Segment3D(_pline.Point3D[i], _pline.Point3D[i + 1]);
            }
            if (ConnectsEndToStart)
            {
                yield return new Segment3D(_pline.Point3D[ct - 1], _pline.Point3D[0]);
            }
        }
    }

    /// <summary>
    /// Same view as VirtualSegment3DCollection, but it builds Segment4D from Point4D so M is
    /// carried along.
    /// </summary>
    public class VirtualSegment4DCollection : IReadOnlyList<Segment4D>
    {
        private Polyline _pline = null;
        public readonly bool ConnectsEndToStart = false;

        public int Count
        {
            get
            {
                if (!ConnectsEndToStart)
                    return _pline.PointCount - 1;
                else
                    return _pline.PointCount;
            }
        }

        public Segment4D this[int index]
        {
            get
            {
                var ct = this.Count;
                // Closing segment of a polygon, as in the 3D view.
                if (ConnectsEndToStart && index == ct - 1)
                    return new Segment4D(_pline.Point4D[ct - 1], _pline.Point4D[0]);
                else
                    return new Segment4D(_pline.Point4D[index], _pline.Point4D[index + 1]);
            }
        }

        public VirtualSegment4DCollection(Polyline pline)
        {
            if (pline == null)
                throw new System.ArgumentNullException(nameof(pline));

            _pline = pline;
            ConnectsEndToStart = _pline is Polygon;
        }

        public IEnumerator<Segment4D> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Segment4D> GetEnumerator_Internal()
        {
            // Follows the 3D view's rules: nothing under two points, then consecutive pairs, then
            // the closing pair for a polygon.
            int ct = _pline.Count;
            if (ct < 2)
            {
                yield break;
            }
            for (int i = 0; i < ct - 1; i++)
            {
                yield return new Segment4D(_pline.Point4D[i], _pline.Point4D[i + 1]);
            }
            if (ConnectsEndToStart)
            {
                yield return new Segment4D(_pline.Point4D[ct - 1], _pline.Point4D[0]);
            }
        }
    }

}
