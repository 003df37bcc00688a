using System;
using System.Diagnostics;
using Geospatial.Helpers;
using Geospatial.Rasters;

namespace Geospatial.Vectors
{
    /// <summary>
    /// A 2D line segment from A to B. A and B are fields, so a local segment can be edited in place.
    /// Left and right are seen standing on A looking toward B, with +x east and +y north.
    /// </summary>
    [DebuggerDisplay(@"{A}->{B}")]
    public struct Segment : ISegment<Point>, IExtent
    {
        public const double DefaultEpsilon = 0.000001;
        public Point A; // First Point of Edge
        public Point B; // Second Point of Edge

        public static readonly Segment NullSegment = new Segment(Point.NullPoint, Point.NullPoint);

        Point ISegment<Point>.PointA { get { return A; } set { A = value; } }
        Point ISegment<Point>.PointB { get { return B; } set { B = value; } }

        public Segment(Point ptA, Point ptB)
        {
            A = ptA;
            B = ptB;
        }

        public Segment(double ax, double ay, double bx, double by)
        {
            A = new Point(ax, ay);
            B = new Point(bx, by);
        }

        public bool IsNull() { return A.IsNull() || B.IsNull(); }

        #region Measures
        public double MinX => Math.Min(A.X, B.X);
        public double MaxX => Math.Max(A.X, B.X);
        public double MinY => Math.Min(A.Y, B.Y);
        public double MaxY => Math.Max(A.Y, B.Y);
        public double DeltaX => B.X - A.X;
        public double DeltaY => B.Y - A.Y;
        public double Length => Math.Sqrt(LengthSquared);
        public double Length2D => Length;
        public double LengthSquared => DeltaX * DeltaX + DeltaY * DeltaY;

        /// <summary>DeltaY / DeltaX: infinite for a vertical segment, NaN for a zero-length one.</summary>
        public double Slope => DeltaY / DeltaX;

        /// <summary>Radians counter-clockwise from +x, in [0, 2π).</summary>
        public double Bearing
        {
            get
            {
                double brg = Math.Atan2(DeltaY, DeltaX);
                if (brg < 0) brg += 2 * Math.PI;
                return brg;
            }
        }

        public Point MidPoint => PointAtFraction(0.5);
        public Point Midpoint() { return PointAtFraction(0.5); }
        public static Point Midpoint(Point a, Point b) { return new Point((a.X + b.X) / 2.0, (a.Y + b.Y) / 2.0); }

        public Extent Extent => new Extent(MinX, MaxX, MinY, MaxY);
        public Extent GetExtent() { return Extent; }
        #endregion

        #region Conversions
        public Vector AsVector() { return new Vector(A, B); }
        public Vector UnitVector() { return AsVector().UnitVector(); }

        /// <summary>Unit vector 90° to the left of A→B.</summary>
        public Vector PerpendicularUnitVector() { return AsVector().Perpendicular(false); }

        public Segment Reverse() { return new Segment(B, A); }

        /// <summary>
        /// The piece from fraction tA to fraction tB of this segment, e.g. Scale(0.25, 0.75) keeps
        /// the middle half.
        /// </summary>
        public Segment Scale(double tA, double tB) { return new Segment(PointAtFraction(tA), PointAtFraction(tB)); }
        public Segment AsSegment2D() { return this; }

        public Polyline AsPolyline()
        {
            var pl = new Polyline();
            pl.Add(A);
            pl.Add(B);
            return pl;
        }

        public Segment Translate(Vector vec) { return new Segment(A.Translate(vec), B.Translate(vec)); }
        public Segment Translate(double dx, double dy) { return new Segment(A.Translate(dx, dy), B.Translate(dx, dy)); }

        /// <summary>A parallel segment; a positive distance lies to the left, a negative one to the right.</summary>
        public Segment Offset(double distance) { return Offset(distance, distance); }

        public Segment Offset(double aDistance, double bDistance)
        {
            var p = PerpendicularUnitVector();
            return new Segment(A.Translate(p.Ratio(aDistance)), B.Translate(p.Ratio(bDistance)));
        }

        /// <summary>A segment of the given length starting at A, turned 90° to the left of A→B.</summary>
        public Segment PerpendicularSegment(double length)
        {
            return new Segment(A, A.Translate(PerpendicularUnitVector().Ratio(length)));
        }
        #endregion

        #region Points along
        /// <summary>t = 0 gives A and t = 1 gives B; values outside 0..1 extrapolate.</summary>
        public Point PointAtFraction(double t) { return new Point(A.X + t * DeltaX, A.Y + t * DeltaY); }

        public Point PointAtDistance(double distance) { return PointAtFraction(distance / Length); }

        /// <summary>Fraction along AB of the foot of the perpendicular from pt, not clamped.</summary>
        public double FractionAlong(Point pt)
        {
            return (DeltaX * (pt.X - A.X) + DeltaY * (pt.Y - A.Y)) / LengthSquared;
        }

        /// <summary>Y on the segment at x, or NaN when x is outside the segment or the segment is vertical.</summary>
        public double InterpolatedY(double x)
        {
            double dx = B.X - A.X;
            if (dx == 0) return double.NaN;
            double t = (B.X - x) / dx;
            if (t < 0 || t > 1.0) return double.NaN;
            return A.Y * t + B.Y * (1 - t);
        }

        /// <summary>X on the segment at y, or NaN when y is outside the segment or the segment is horizontal.</summary>
        public double InterpolatedX(double y)
        {
            double dy = B.Y - A.Y;
            if (dy == 0) return double.NaN;
            double t = (B.Y - y) / dy;
            if (t < 0 || t > 1.0) return double.NaN;
            return A.X * t + B.X * (1 - t);
        }

        /// <summary>
        /// Points strictly between A and B so that no piece is longer than maxLength (A and B are
        /// not included). A segment no longer than maxLength gives an empty polyline.
        /// </summary>
        public Polyline Densify(double maxLength)
        {
            var added = new Polyline();
            double length = Length;
            if (length > maxLength)
            {
                int numSegs = (int)Math.Ceiling(length / maxLength);
                for (int i = 1; i < numSegs; i++)
                    added.Add(PointAtFraction((double)i / numSegs));
            }
            return added;
        }

        public Point NearestPoint(Point pt) { return NearestPoint(pt, out _); }

        /// <summary>The point of the segment nearest pt; t is its fraction along AB, in 0..1.</summary>
        public Point NearestPoint(Point pt, out double t)
        {
            double lenSq = LengthSquared;
            if (lenSq == 0) { t = 0; return A; }
            t = (DeltaX * (pt.X - A.X) + DeltaY * (pt.Y - A.Y)) / lenSq;
            if (t <= 0) { t = 0; return A; }
            if (t >= 1) { t = 1; return B; }
            return PointAtFraction(t);
        }
        #endregion

        #region Distances and sides
        public double DistanceToPoint(Point pt) { return Math.Sqrt(DistanceToPointSquared(pt.X, pt.Y, out _)); }
        public double DistanceToPoint(Point pt, out RelativePosition position) { return Math.Sqrt(DistanceToPointSquared(pt.X, pt.Y, out position)); }
        public double DistanceToPoint(double x, double y) { return Math.Sqrt(DistanceToPointSquared(x, y, out _)); }
        public double DistanceToPointSquared(Point pt) { return DistanceToPointSquared(pt.X, pt.Y, out _); }

        /// <summary>
        /// Squared distance from (x, y) to the nearest point of the segment. Points beyond an end are
        /// measured to that end. A zero-length segment measures to A with an Undefined position.
        /// </summary>
        public double DistanceToPointSquared(double x, double y, out RelativePosition position)
        {
            double lenSq = LengthSquared;
            double ax = x - A.X, ay = y - A.Y;
            if (lenSq == 0) { position = RelativePosition.Undefined; return ax * ax + ay * ay; }
            double t = (DeltaX * ax + DeltaY * ay) / lenSq;
            if (t < 0) { position = RelativePosition.BeforeA; return ax * ax + ay * ay; }
            if (t > 1)
            {
                position = RelativePosition.AfterB;
                double bx = x - B.X, by = y - B.Y;
                return bx * bx + by * by;
            }
            position = RelativePosition.BetweenAandB;
            double cross = DeltaX * ay - DeltaY * ax;
            return cross * cross / lenSq;
        }

        /// <summary>Distance from the infinite line AB, positive on the left and negative on the right.</summary>
        public double PerpendicularSignedDistance(Point p)
        {
            double len = Length;
            if (len == 0) return A.DistanceTo(p);
            return (DeltaX * (p.Y - A.Y) - DeltaY * (p.X - A.X)) / len;
        }

        public bool PointIsLeft(Point p) { return (DeltaX * (p.Y - A.Y)) - (DeltaY * (p.X - A.X)) > 0; }
        public bool PointIsRight(Point p) { return (DeltaX * (p.Y - A.Y)) - (DeltaY * (p.X - A.X)) < 0; }

        /// <summary>True when pt is closer than tolerance to the segment (strictly).</summary>
        public bool CloseTo(Point pt, double tolerance)
        {
            return CloseTo(pt, tolerance, out _, out _, out _);
        }

        /// <summary>
        /// True when pt is closer than tolerance to the segment. nearest is the closest point of the
        /// segment, t its fraction along AB (0..1), distance the distance to it.
        /// </summary>
        public bool CloseTo(Point pt, double tolerance, out Point nearest, out double t, out double distance)
        {
            if (pt.X < MinX - tolerance || pt.X > MaxX + tolerance || pt.Y < MinY - tolerance || pt.Y > MaxY + tolerance)
            {
                nearest = Point.NullPoint; t = double.NaN; distance = double.PositiveInfinity;
                return false;
            }
            nearest = NearestPoint(pt, out t);
            distance = nearest.DistanceTo(pt);
            return distance < tolerance;
        }

        /// <summary>
        /// True when pt lies within tolerance of the infinite line through A and B. isMatch tells
        /// whether it lies ahead of A, in the direction of B (a point the segment, extended, runs
        /// into rather than one behind its start).
        /// </summary>
        public bool IsColinear(Point pt, double tolerance, out bool isMatch)
        {
            isMatch = false;
            double len = Length;
            if (len == 0) return false;
            if (Math.Abs(PerpendicularSignedDistance(pt)) > tolerance) return false;
            isMatch = DeltaX * (pt.X - A.X) + DeltaY * (pt.Y - A.Y) > 0;
            return true;
        }
        #endregion

        #region Extents
        public bool MBROverlaps(IExtent ext) { return MBROverlaps(ext.Extent); }
        public bool MBROverlaps(Extent ext) { return MBROverlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY); }
        public bool MBROverlaps(Segment seg) { return MBROverlaps(seg, 0.0); }

        public bool MBROverlaps(Segment seg, double tolerance)
        {
            return MBROverlaps(seg.MinX - tolerance, seg.MaxX + tolerance, seg.MinY - tolerance, seg.MaxY + tolerance);
        }

        public bool MBROverlaps(double minX, double maxX, double minY, double maxY)
        {
            return !(MaxX < minX || MinX > maxX || MaxY < minY || MinY > maxY);
        }

        public bool ClipToExtent(IExtent ext) { return ClipToExtent(ext.Extent); }
        public bool ClipToExtent(Extent ext) { return ClipToExtent(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, out _, out _); }
        public bool ClipToExtent(RasterDefinition raster) { return ClipToExtent(raster.MinX, raster.MaxX, raster.MinY, raster.MaxY, out _, out _); }

        /// <summary>
        /// Liang–Barsky clip of this segment to the box. On true, A and B are moved onto the box and
        /// t0/t1 are their fractions along the original segment; on false the segment is unchanged.
        /// </summary>
        public bool ClipToExtent(double minX, double maxX, double minY, double maxY, out double t0, out double t1)
        {
            t0 = 0.0; t1 = 1.0;
            if (!MBROverlaps(minX, maxX, minY, maxY)) return false;
            double dx = DeltaX, dy = DeltaY;
            if (!ClipParametric(-dx, A.X - minX, ref t0, ref t1)) return false;
            if (!ClipParametric(dx, maxX - A.X, ref t0, ref t1)) return false;
            if (!ClipParametric(-dy, A.Y - minY, ref t0, ref t1)) return false;
            if (!ClipParametric(dy, maxY - A.Y, ref t0, ref t1)) return false;
            var a = A;
            if (t1 < 1.0) B = new Point(a.X + t1 * dx, a.Y + t1 * dy);
            if (t0 > 0.0) A = new Point(a.X + t0 * dx, a.Y + t0 * dy);
            return true;
        }

        private static bool ClipParametric(double p, double q, ref double t0, ref double t1)
        {
            if (p < 0.0)
            {
                double r = q / p;
                if (r > t1) return false;
                if (r > t0) t0 = r;
            }
            else if (p > 0.0)
            {
                double r = q / p;
                if (r < t0) return false;
                if (r < t1) t1 = r;
            }
            else if (q < 0.0)
                return false;
            return true;
        }
        #endregion

        #region Changes in place
        /// <summary>Moves both ends apart along AB by half of extendDistance each.</summary>
        public void Extend(double extendDistance)
        {
            var u = UnitVector();
            double half = extendDistance / 2;
            var a = A;
            var b = B;
            A = new Point(a.X - u.DeltaX * half, a.Y - u.DeltaY * half);
            B = new Point(b.X + u.DeltaX * half, b.Y + u.DeltaY * half);
        }

        /// <summary>Moves A so that the segment has the given length, keeping B.</summary>
        public void ExtendA(double newLength)
        {
            var u = UnitVector();
            A = new Point(B.X - u.DeltaX * newLength, B.Y - u.DeltaY * newLength);
        }

        /// <summary>Moves B so that the segment has the given length, keeping A.</summary>
        public void ExtendB(double newLength)
        {
            var u = UnitVector();
            B = new Point(A.X + u.DeltaX * newLength, A.Y + u.DeltaY * newLength);
        }
        #endregion

        #region Intersections
        public bool Intersects(Segment other) { return Intersects(other, out _, out _, out _, out _, DefaultEpsilon); }
        public bool Intersects(Segment other, double tolerance) { return Intersects(other, out _, out _, out _, out _, tolerance); }

        /// <summary>
        /// True when the two segments cross. (x, y) is the crossing and ta/tb its fractions along this
        /// and the other segment. A crossing within tolerance (as a fraction) past an end counts, and
        /// its fractions are clamped to 0..1. Parallel or zero-length segments give false.
        /// </summary>
        public bool Intersects(in Segment other, out double x, out double y, out double ta, out double tb, double tolerance = DefaultEpsilon)
        {
            x = y = ta = tb = double.NaN;
            if (!MBROverlaps(other, tolerance)) return false;
            if (!LineCrossing(other, out x, out y, out ta, out tb)) return false;
            if (ta >= 0 && ta <= 1 && tb >= 0 && tb <= 1) return true;
            if (ta > -tolerance && ta < 1 + tolerance && tb > -tolerance && tb < 1 + tolerance)
            {
                ta = Math.Clamp(ta, 0, 1);
                tb = Math.Clamp(tb, 0, 1);
                return true;
            }
            return false;
        }

        /// <summary>True when pt is within nearDistance of the segment (inclusive).</summary>
        public bool Intersects(Point pt, double nearDistance) { return DistanceToPoint(pt) <= nearDistance; }

        public bool Intersects(Extent ext)
        {
            var copy = this;
            return copy.ClipToExtent(ext);
        }

        /// <summary>
        /// Crossing of the two infinite lines. Returns true when it lies on both segments, or within
        /// epsilon (a distance) of one of the four end points; (x, y), ta and tb are set whenever the
        /// lines are not parallel.
        /// </summary>
        public bool IntersectPoint(Segment other, out double x, out double y, out double ta, out double tb, double epsilon = 0.01)
        {
            if (!LineCrossing(other, out x, out y, out ta, out tb)) return false;
            if (ta >= 0 && ta <= 1 && tb >= 0 && tb <= 1) return true;
            if (Math.Abs(x - A.X) < epsilon && Math.Abs(y - A.Y) < epsilon) { ta = 0; return true; }
            if (Math.Abs(x - B.X) < epsilon && Math.Abs(y - B.Y) < epsilon) { ta = 1; return true; }
            if (Math.Abs(x - other.A.X) < epsilon && Math.Abs(y - other.A.Y) < epsilon) { tb = 0; return true; }
            if (Math.Abs(x - other.B.X) < epsilon && Math.Abs(y - other.B.Y) < epsilon) { tb = 1; return true; }
            return false;
        }

        /// <summary>
        /// Like IntersectPoint, but an end point of one segment lying on the other (within a relative
        /// tolerance) counts as a crossing at that node, with its fraction snapped to 0 or 1.
        /// </summary>
        public bool IntersectPointCheckNodes(Segment other, out double x, out double y, out double ta, out double tb)
        {
            double tol = DefaultEpsilon * Math.Max(Length, other.Length);
            if (LineCrossing(other, out x, out y, out ta, out tb) && ta >= 0 && ta <= 1 && tb >= 0 && tb <= 1)
                return true;
            double t;
            if (other.DistanceToPoint(A) <= tol) { other.NearestPoint(A, out t); x = A.X; y = A.Y; ta = 0; tb = t; return true; }
            if (other.DistanceToPoint(B) <= tol) { other.NearestPoint(B, out t); x = B.X; y = B.Y; ta = 1; tb = t; return true; }
            if (DistanceToPoint(other.A) <= tol) { NearestPoint(other.A, out t); x = other.A.X; y = other.A.Y; ta = t; tb = 0; return true; }
            if (DistanceToPoint(other.B) <= tol) { NearestPoint(other.B, out t); x = other.B.X; y = other.B.Y; ta = t; tb = 1; return true; }
            return false;
        }

        private bool LineCrossing(Segment other, out double x, out double y, out double ta, out double tb)
        {
            double ax = DeltaX, ay = DeltaY, bx = other.DeltaX, by = other.DeltaY;
            double den = by * ax - bx * ay;
            if (den == 0) { x = y = ta = tb = double.NaN; return false; }
            double cy = A.Y - other.A.Y;
            double cx = A.X - other.A.X;
            ta = (bx * cy - by * cx) / den;
            tb = (ax * cy - ay * cx) / den;
            x = A.X + ta * ax;
            y = A.Y + ta * ay;
            return true;
        }

        /// <summary>
        /// Where the line through origin and pnt crosses the line through p1 and p2. False, with
        /// result = pnt, when the lines are parallel.
        /// </summary>
        public static bool IntersectsLineSegment(Point pnt, Point origin, Point p1, Point p2, out Point result)
        {
            var ray = new Segment(origin, pnt);
            if (ray.LineCrossing(new Segment(p1, p2), out double x, out double y, out _, out _))
            {
                result = new Point(x, y);
                return true;
            }
            result = pnt;
            return false;
        }

        /// <summary>
        /// For segments leaving the same node: true when b's bearing lies strictly between a's and
        /// c's, turning from a in the given direction.
        /// </summary>
        public static bool BearingInOrder(Segment a, Segment b, Segment c, Orientation orientation)
        {
            double twoPi = 2 * Math.PI;
            double ab = b.Bearing - a.Bearing, ac = c.Bearing - a.Bearing;
            if (orientation == Orientation.Clockwise) { ab = -ab; ac = -ac; }
            ab = ((ab % twoPi) + twoPi) % twoPi;
            ac = ((ac % twoPi) + twoPi) % twoPi;
            if (ac == 0) ac = twoPi;
            return ab > 0 && ab < ac;
        }

        /// <summary>Area under the straight line from (x0, y0) to (x1, y1) (trapezoid rule).</summary>
        public static double Integrate(double x0, double y0, double x1, double y1)
        {
            return (x1 - x0) * (y0 + y1) / 2.0;
        }
        #endregion

        #region Rasterizing
        /// <summary>Calls action with the 1D index of every raster cell the segment passes through.</summary>
        public void Rasterize(RasterDefinition raster, Action<int> action)
        {
            Rasterize(raster, action, (i, a) => a(i));
        }

        /// <summary>Calls action with every raster cell the segment passes through.</summary>
        public void Rasterize(RasterDefinition raster, Action<Pixel> action)
        {
            Rasterize(raster, action, (i, a) => a(raster.CellIndex2D(i)));
        }

        /// <summary>
        /// Walks the cells the segment passes through, in order from A to B, calling op with each
        /// cell's 1D index and state. Only cells inside the raster are visited; returns whether any
        /// was.
        /// </summary>
        public bool Rasterize<T>(RasterDefinition raster, T state, Action<int, T> op)
        {
            var seg = this;
            if (!seg.ClipToExtent(raster)) return false;
            int rows = raster.Rows, cols = raster.Cols;
            double cs = raster.CellSize;
            double fx0 = (seg.A.X - raster.MinX) / cs, fy0 = (raster.MaxY - seg.A.Y) / cs;
            double fx1 = (seg.B.X - raster.MinX) / cs, fy1 = (raster.MaxY - seg.B.Y) / cs;
            int c = Math.Clamp((int)Math.Floor(fx0), 0, cols - 1), r = Math.Clamp((int)Math.Floor(fy0), 0, rows - 1);
            int cEnd = Math.Clamp((int)Math.Floor(fx1), 0, cols - 1), rEnd = Math.Clamp((int)Math.Floor(fy1), 0, rows - 1);
            double dx = fx1 - fx0, dy = fy1 - fy0;
            int stepC = Math.Sign(dx), stepR = Math.Sign(dy);
            double tDeltaC = stepC != 0 ? Math.Abs(1.0 / dx) : double.PositiveInfinity;
            double tDeltaR = stepR != 0 ? Math.Abs(1.0 / dy) : double.PositiveInfinity;
            double tMaxC = stepC > 0 ? (c + 1 - fx0) / dx : stepC < 0 ? (c - fx0) / dx : double.PositiveInfinity;
            double tMaxR = stepR > 0 ? (r + 1 - fy0) / dy : stepR < 0 ? (r - fy0) / dy : double.PositiveInfinity;
            int maxSteps = Math.Abs(cEnd - c) + Math.Abs(rEnd - r) + 1;
            for (int n = 0; n < maxSteps; n++)
            {
                op(r * cols + c, state);
                if (r == rEnd && c == cEnd) break;
                if (tMaxC < tMaxR) { c += stepC; tMaxC += tDeltaC; }
                else { r += stepR; tMaxR += tDeltaR; }
                if (c < 0 || c >= cols || r < 0 || r >= rows) break;
            }
            return true;
        }
        #endregion

        public override string ToString() { return string.Format("{0}->{1}", A, B); }
    }
}
