/*
 * Represents a location on a polyline as a segment index plus a fraction along that segment, with
 * the point carried alongside. Ordering reads only SegmentIndex and Fraction: Sort, LessThan,
 * GreaterThan, Equals and the nested comparer all route through the static Compare, which orders
 * points first by segment and then by fraction.
 */
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors
{
    /// <summary>
    /// A structure recording a point on a polyline and where the point is in relation to a segment.
    /// </summary>
    public struct PointOnPolyline : System.IEquatable<PointOnPolyline>
    {
        /// <summary>
        /// Sentinel that IsValid rejects on all three counts: negative segment index, NaN fraction
        /// and null point.
        /// </summary>
        public static readonly PointOnPolyline NullPointOnPolyline = new PointOnPolyline(Point.NullPoint, -1, double.NaN);

        public Point Point;
        public int SegmentIndex;
        /// <summary>
        /// IsStart and IsEnd read this as 0 at the segment's start and 1 at its end.
        /// </summary>
        public double Fraction; 

        /// <summary>True at the polyline's first point, within fractionTolerance of the first segment.</summary>
        public bool IsStart(double fractionTolerance)
        {
            return SegmentIndex == 0 && Fraction <= fractionTolerance;
        }

        /// <summary>True at the last point of a polyline of segmentCount segments, within fractionTolerance of the last segment.</summary>
        public bool IsEnd(int segmentCount, double fractionTolerance)
        {
            // Example: with segmentCount 3 and tolerance 0.01, SegmentIndex 2 with Fraction 0.995
            // passes, since 0.995 >= 0.99.
            return SegmentIndex == segmentCount - 1 && Fraction >= 1 - fractionTolerance;
        }

        public bool IsValid()
        {
            return IsValid(this);
        }

        public bool IsNull()
        {
            return !IsValid(this);
        }

        public static bool IsValid(PointOnPolyline pop)
        {
            if (pop.SegmentIndex < 0) { return false; }
            if (double.IsNaN(pop.Fraction)) { return false; }
            if (pop.Point.IsNull()) { return false; }
            return true;
        }

        public PointOnPolyline(double x, double y, int segmentIndex, double fraction)
        {
            this.Point = new Point(x, y);
            this.SegmentIndex = segmentIndex;
            this.Fraction = fraction;
        }

        public PointOnPolyline(Point pt, int segmentIndex, double fraction)
        {
            this.Point = pt;
            this.SegmentIndex = segmentIndex;
            this.Fraction = fraction;
        }

        public static List<PointOnPolyline> Sort(List<PointOnPolyline> points)
        {
            // Returns a new list and leaves the input's order as it was; OrderBy is stable, so
            // ties keep their input order.
            return points.OrderBy(pop => pop.SegmentIndex).ThenBy(pop => pop.Fraction).ToList();
        }

        public override string ToString()
        {
            return string.Format("Segment={0}, Fraction={1}, Point={2}", this.SegmentIndex, this.Fraction, this.Point);
        }

        public bool LessThan(PointOnPolyline pop)
        {
            return PointOnPolyline.Compare(this, pop) == -1;
        }

        public bool GreaterThan(PointOnPolyline pop)
        {
            return PointOnPolyline.Compare(this, pop) == 1;
        }

        public bool Equals(PointOnPolyline pop)
        {
            // Equality ignores Point, so two entries at the same segment and fraction are equal
            // whatever their coordinates.
            return PointOnPolyline.Compare(this, pop) == 0;
        }

        public static int Compare(PointOnPolyline pop1, PointOnPolyline pop2)
        {
            // A NaN fraction fails both the < and == tests, so such pairs fall through to 1 in
            // either argument order; NullPointOnPolyline therefore does not equal itself.
            if (pop1.SegmentIndex < pop2.SegmentIndex) return -1;
            if (pop1.SegmentIndex == pop2.SegmentIndex)
            {
                if (pop1.Fraction < pop2.Fraction) return -1;
                else if (pop1.Fraction == pop2.Fraction) return 0;
                else return 1;
            }
            return 1;
        }

        public static System.Collections.Generic.IComparer<PointOnPolyline> Comparer()
        {
            return new PointOnPolylineComparer();
        }

        public class PointOnPolylineComparer : System.Collections.Generic.IComparer<PointOnPolyline>
        {
            public int Compare(PointOnPolyline x, PointOnPolyline y)
            {
                return PointOnPolyline.Compare(x, y);
            }
        }
    }
}
