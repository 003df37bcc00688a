/*
 * Circle geometry on Point: bounds, point and polyline containment, overlap with a rectangular
 * Extent, line-crossing tests and circumcircles built from three points. Most tests reduce to
 * comparing a distance from Center with Radius. IntersectsSegment supplies crossing points and
 * their fractions along a segment. GetContainedSubsegments walks a polyline's segments through it
 * to split the line into runs inside and outside the circle. The struct holds no state beyond
 * Center and Radius.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors
{
    using Utility;

    [System.Diagnostics.DebuggerDisplay("{ToString()}")]
    public struct Circle : IExtent
    {
        /// <summary>
        /// Public mutable fields; every bound (MinX..MaxY, Extent) is recomputed from them on each
        /// read.
        /// </summary>
        public Point Center;
        public double Radius;

        public double X { get { return Center.X; } }
        public double Y { get { return Center.Y; } }

        /// <summary>
        /// The bounds form the square around the circle; Center (10,5) with Radius 2 gives X 8..12
        /// and Y 3..7.
        /// </summary>
        public double MaxX { get { return Center.X + Radius; } }
        public double MinX { get { return Center.X - Radius; } }
        public double MaxY { get { return Center.Y + Radius; } }
        public double MinY { get { return Center.Y - Radius; } }

        /// <summary>
        /// Only NaN is rejected; infinite values or a negative radius still pass.
        /// </summary>
        public static bool IsValid(Circle circ)
        {
            if (double.IsNaN(circ.Center.X) || double.IsNaN(circ.Center.Y) || double.IsNaN(circ.Radius))
                return false;
            return true;
        }

        public Circle(double x, double y, double rad)
        {
            this.Center = new Point(x, y);
            this.Radius = rad;
        }

        public Circle(Point c, double rad)
        {
            this.Center = c;
            this.Radius = rad;
        }

        /// <summary>
        /// Exact floating-point equality on all three values, with no tolerance.
        /// </summary>
        public bool Equals(Circle circ)
        {
            if (circ.Radius == this.Radius && circ.Center.X == this.Center.X && circ.Center.Y == this.Center.Y)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public Extent Extent
        {
            get
            {
                return new Extent(MinX, MaxX, MinY, MaxY);
            }
        }

        /// <summary>
        /// A point exactly on the perimeter counts as contained because the comparison is &lt;=.
        /// </summary>
        public bool Contains(Point ptm)
        {
            if (ptm.DistanceTo(this.Center) <= this.Radius)
                return true;
            return false;
        }

        public bool Contains(IPoint ptm)
        {
            if (ptm.DistanceTo(this.Center) <= this.Radius)
                return true;
            return false;
        }

        /// <summary>
        /// Compute the distance of a Point to the nearest spot on the Circle
        /// </summary>
        /// <param name="ptm">Point of interest to compare</param>
        /// <returns></returns>
        public double PerimeterDistanceToPoint(Point ptm)
        {
            // The absolute value hides which side the point is on: with Radius 5, distances 7 and
            // 3 from the center both give 2.
            return Math.Abs(Center.DistanceTo(ptm) - Radius);
        }
        #region INTERSECTION

        //Return true if circle and extent "intersect"
        public static bool Intersects(Point centerCircle, double radius, Extent extent)
        {
            // Builds a temporary circle so the static form reuses the instance Overlaps logic.
            Circle cpm = new Circle(centerCircle, radius);
            return cpm.Overlaps(extent);
        }
        public bool Overlaps(Extent extent)
        {
            // Quick rejection on bounding boxes; because the tests use <= and >=, bounds that only
            // touch an extent edge count as no overlap.
            if (MaxX <= extent.MinX)
                return false;
            if (MinX >= extent.MaxX)
                return false;
            if (MaxY <= extent.MinY)
                return false;
            if (MinY >= extent.MaxY)
            {
                return false;
            }
            // If the extent holds the center, the shapes overlap; past this point the center lies
            // outside the extent.
            if (extent.Contains(Center))
                return true;

            double cx = Center.X;
            double cy = Center.Y;

            // Left Edge of the extent is OOB
            if (cx <= extent.MinX)
            {
                // Center is diagonally beyond a corner, so the nearest extent point is that corner
                // and the shapes overlap only if the circle reaches it.
                if (cy >= extent.MaxY)
                    return Contains(extent.UpperLeft);
                if (cy <= extent.MinY)
                    return Contains(extent.LowerLeft);
                // Center is level with the extent, so the first MaxX test has already made this
                // true.
                return MaxX > extent.MinX;
            }
            // Right Edge of extent is OOB
            else if (cx >= extent.MaxX)
            {
                if (cy >= extent.MaxY)
                    return Contains(extent.UpperRight);
                if (cy <= extent.MinY)
                    return Contains(extent.LowerRight);
                return MinX < extent.MaxX;
            }

            // Top edge of the extent is OOB
            if (cy >= extent.MaxY)
                return MinY < extent.MaxY;

            // Bottom edge of the extent is OOB
            if (cy <= extent.MinY)
                return MaxY > extent.MinY;

            return true;
        }
        public bool IntersectsSegment(Segment seg)
        {
            Point pt1, pt2;
            double t1, t2;
            return IntersectsSegment(seg, out pt1, out t1, out pt2, out t2);
        }
        /// <summary>
        /// Treats the extended segment as a line and projects Center onto it to find the closest
        /// point, then steps halfcord either way to reach the two crossings. Example: start
        /// (-20,0), direction (1,0), Center (0,3), r 5 gives proj 20, foot (0,0), distance 3,
        /// halfcord 4, crossings at proj 16 and 24, i.e. (-4,0) and (4,0). t1 and t2 come from
        /// origsegment, so callers test 0&lt;t&lt;1 to see whether a crossing lies on it.
        /// </summary>
        public bool IntersectsSegment(Segment seg, out Point int1, out double t1, out Point int2, out double t2)
        {
            //(cx,cy) will be the centerpoint of circle c (x-cx)ˆ2 + (y-cy)ˆ2 = rˆ2
            Segment origsegment = seg;
            //Stretch the segment out by double the radius so we can see ifs it intersects from far away as well
            seg.Extend(Radius * 2.1);

            double len = seg.Length;

            double x1 = seg.A.X;
            double y1 = seg.A.Y;

            double cx = Center.X;
            double cy = Center.Y;
            double r = Radius;


            //get independent direction variables for x & y
            double dx = seg.DeltaX / len;
            double dy = seg.DeltaY / len;

            // calculate projection
            double proj = dx * (cx - x1) + dy * (cy - y1);

            //x,y coord of projection pt
            double pX = proj * dx + x1;
            double pY = proj * dy + y1;

            //distance from projection to circle center
            double distSquared = Math.Sqrt((pX - cx) * (pX - cx) + (pY - cy) * (pY - cy));

            //if distance from centerpt of circle to projected pt on segment is less than the radius, there is an intersection
            if (distSquared < r)
            {
                //half cord length
                double halfcord = Math.Sqrt((r * r) - (distSquared * distSquared));

                // tvi1 lies nearer A along the line than tvi2.
                double tvi1 = proj - halfcord;
                double X1 = tvi1 * dx + x1;
                double Y1 = tvi1 * dy + y1;
                int1 = new Point(X1, Y1);
                t1 = origsegment.FractionAlong(int1);

                double tvi2 = proj + halfcord;
                double X2 = tvi2 * dx + x1;
                double Y2 = tvi2 * dy + y1;
                int2 = new Point(X2, Y2);
                t2 = origsegment.FractionAlong(int2);

                return true;
            }
            else
            {
                // With no crossing the outputs are NullPoint and NaN, so callers must go by the
                // return value.
                int1 = Point.NullPoint;
                int2 = Point.NullPoint;
                t1 = double.NaN;
                t2 = double.NaN;
                return false;
            }
        }



        public bool MBROverlaps(IExtent other)
        {
            return Extent.MBROverlaps(other);
        }

        /// <summary>
        /// A circle is convex, so if every vertex lies inside, every segment between them does too;
        /// the extent test first turns away polylines whose box misses the circle's.
        /// </summary>
        public bool Contains(Polyline pline)
        {
            if (!Polyline.IsValidPolyline(pline))
                return false;

            if (!MBROverlaps(pline.ComputeExtent()))
                return false;

            for (int i = 0; i < pline.PointCount; i++)
            {
                Point p = pline[i];
                if (!Contains(p))
                    return false;
            }
            return true;
        }
        /// <summary>
        /// Breaks the polyline up into the parts that ARE contained and the parts that are not
        /// </summary>
        /// <param name="polyline"></param>
        /// <returns>It returns a tuple: Item1 = fractional distance along containing the first point; Item2 = fractional distance along containing the Second point. -1 if that part of the polyline does not represent the beginning or the end of a part of the movement</returns>
        public List<Tuple<double, double>> GetContainedSubsegments(Polyline polyline)
        {
            // Walks the segments as a two-state machine: inpoly says whether the line is currently
            // inside, and each crossing with 0<t<1 opens or closes a run. Positions are stored as
            // lengths: s.Length * t plus cuml[i-1] for the segments before. Example: one segment
            // (-10,0)-(10,0) with Center (0,0) and Radius 5 crosses at t 0.25 and 0.75, giving the
            // pair (5, 15).
            List<Tuple<double, double>> submovements = new List<Tuple<double, double>>();

            if (!Polyline.IsValidPolyline(polyline))
                return submovements;

            double[] cuml = polyline.CumulativeSegmentLengths();

            double lastunderstart = 0;
            bool inpoly;

            Segment seg = polyline.Segments[0];
            Point p1 = seg.A;
            // If the first vertex lies within choke of the perimeter, it is moved that far along
            // the first segment so the starting state comes from a point off the boundary.
            double choke = 0.00001;
            if (this.PerimeterDistanceToPoint(p1) < choke)
                p1 = seg.PointAtDistance(choke);

            if (this.Contains(p1))
            {
                inpoly = true;
                lastunderstart = 0;
            }
            else
            {
                inpoly = false;
            }

            // go through each segment
            for (int i = 0; i < polyline.SegmentCount; i++)
            {
                Segment s = polyline.Segments[i];
                Point pa, pb;
                double ta, tb;
                if (this.IntersectsSegment(s, out pa, out ta, out pb, out tb))
                {
                    if (inpoly)
                    {

                        if (ta > 0 && ta < 1)
                            throw new NotImplementedException();
                        if (tb > 0 && tb < 1)
                        {
                            double endunder = (s.Length * tb);
                            if (i != 0)
                                endunder += cuml[i - 1];

                            submovements.Add(new Tuple<double, double>(lastunderstart, endunder));
                            inpoly = false;
                        }
                    }
                    else
                    {
                        if (ta > 0 && ta < 1)
                        {
                            double start = (s.Length * ta);
                            if (i != 0)
                                start += cuml[i - 1];

                            lastunderstart = start;
                            inpoly = true;
                        }
                        // One segment can both enter and leave the circle, closing the run just
                        // opened.
                        if (tb > 0 && tb < 1)
                        {
                            double endunder = (s.Length * tb);
                            if (i != 0)
                                endunder += cuml[i - 1];

                            submovements.Add(new Tuple<double, double>(lastunderstart, endunder));
                            inpoly = false;
                        }
                    }
                }
            }

            // A run still open after the last segment ends at the polyline's full length.
            if (inpoly)
            {
                submovements.Add(new Tuple<double, double>(lastunderstart, polyline.ComputeLength()));
            }


            return submovements;
        }
        #endregion

        #region Static Creators

        /// <summary>
        /// Radius is measured from A; B and C lie at the same distance up to rounding.
        /// </summary>
        public static Circle ComputeCircumCircle(Point A, Point B, Point C)
        {
            Point center = Circle.ComputeCenter(A, B, C);
            double rad = A.DistanceTo(center);
            return new Circle(center, rad);
        }

        /// <summary>
        /// http://en.wikipedia.org/wiki/Circumscribed_circle
        /// </summary>
        /// <param name="A"></param>
        /// <param name="B"></param>
        /// <param name="C"></param>
        /// <returns></returns>
        public static Point ComputeCenter(Point A, Point B, Point C)
        {
            // Solves for the circumcenter relative to A using the edge vectors to B and C. div is
            // twice their cross product and is zero when the points are collinear or two of them
            // coincide. Example: A (0,0), B (2,0), C (0,2) give lensq1 4, lensq2 4, div 8, center
            // (1,1), radius √2.
            double w1 = (B.X - A.X);
            double h1 = (B.Y - A.Y);
            double lensq1 = w1 * w1 + h1 * h1;


            double w2 = (C.X - A.X);
            double h2 = (C.Y - A.Y);
            double lensq2 = w2 * w2 + h2 * h2;


            double div = (2d * (w1 * h2 - h1 * w2));

            if (div == 0)
                throw new Exception("Colinear points");

            double cx = A.X + (h2 * lensq1 - h1 * lensq2) / div;
            double cy = A.Y + (w1 * lensq2 - w2 * lensq1) / div;
            return new Point(cx, cy);
        }

        /// <summary>
        /// Same calculation for IPoint inputs, still returning a concrete Point.
        /// </summary>
        public static Point ComputeCenter(IPoint A, IPoint B, IPoint C)
        {
            double w1 = (B.X - A.X);
            double h1 = (B.Y - A.Y);
            double lensq1 = w1 * w1 + h1 * h1;


            double w2 = (C.X - A.X);
            double h2 = (C.Y - A.Y);
            double lensq2 = w2 * w2 + h2 * h2;


            double div = (2d * (w1 * h2 - h1 * w2));

            if (div == 0)
                throw new Exception("Colinear points");

            double cx = A.X + (h2 * lensq1 - h1 * lensq2) / div;
            double cy = A.Y + (w1 * lensq2 - w2 * lensq1) / div;
            return new Point(cx, cy);
        }
        #endregion        

        #region Printing

        public override string ToString()
        {
            return "Center: " + Center.ToString() + ", Radius: " + Radius.ToString();
        }
        #endregion
    }
}
