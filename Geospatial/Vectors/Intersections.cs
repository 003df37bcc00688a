namespace Geospatial.Vectors
{
    /// <summary>
    /// Describes the intersection of a polyline in collection A with a polyline in collection B.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{GetDebuggerDisplay(),nq}")]
    public struct LineCollectionIntersection
    {
        /// <summary>
        /// The index of the intersecting polyline in collection A.
        /// </summary>
        public readonly int APolylineIndex;


        /// <summary>
        /// The index of the intersecting polyline in collection B.
        /// </summary>
        public readonly int BPolylineIndex;


        // the point at which the two lines intersect
        public readonly LineIntersection Intersection;

        /// <summary>
        /// A marker for no intersection between two line collections.
        /// </summary>
        public static readonly LineCollectionIntersection NullIntersection = new LineCollectionIntersection(LineIntersection.NullIntersection, -1, -1);


        /// <summary>
        /// Constructor.
        /// </summary>
        public LineCollectionIntersection(LineIntersection intersection, int aPolylineIndex, int bPolylineIndex)
        {
            this.Intersection = intersection;
            this.APolylineIndex = aPolylineIndex;
            this.BPolylineIndex = bPolylineIndex;
        }


        /// <summary>
        /// This intersection is between A and B. Swap it to B and A.
        /// </summary>
        public LineCollectionIntersection SwapAB()
        {
            // The segment positions and the polyline indices are swapped together, so the result
            // describes the same crossing from B's side. Swapping twice gives back the original
            // values.
            return new LineCollectionIntersection(Intersection.SwapAB(), BPolylineIndex, APolylineIndex);
        }


        private string GetDebuggerDisplay()
        {
            return $"({APolylineIndex.ToString()} x {BPolylineIndex.ToString()}) {Intersection.Point.ToString()}";
        }
    }



    /// <summary>
    /// Describes the intersection of a line segment with another line segment; values represent the point
    /// of intersection.
    /// </summary>
    public struct LineIntersection
    {
        /// <summary>
        /// A marker indicating that a line collection has no intersect with another line collection.
        /// </summary>
        public static LineIntersection NullIntersection =
            new LineIntersection(Point.NullPoint, -1, double.NaN, -1, double.NaN);

        /// <summary>
        /// The portion of the <see cref="LineIntersection"/> that describes where it falls along
        /// the first (A) line segment.
        /// </summary>
        public readonly PointOnPolyline AIntersection;


        /// <summary>
        /// The portion of the <see cref="LineIntersection"/> that describes where it falls along
        /// the second (B) line segment.
        /// </summary>
        public readonly PointOnPolyline BIntersection;


        /// <summary>
        /// The intersection point described by this struct.
        /// </summary>
        public Point Point => AIntersection.Point;


        /// <summary>
        /// Constructor.
        /// </summary>
        public LineIntersection(Point pt, int segIdxA, double fracAlongA, int segIdxB, double fracAlongB)
        {
            // Both parts share one point and differ only in segment index and fraction. Point
            // reads the A part, so after SwapAB it reports the former B point, which is the same
            // point whenever this constructor built it.
            this.AIntersection = new PointOnPolyline(pt, segIdxA, fracAlongA);
            this.BIntersection = new PointOnPolyline(pt, segIdxB, fracAlongB);
        }


        /// <summary>
        /// Constructor.
        /// </summary>
        public LineIntersection(double x, double y, int segIdxA, double fracAlongA, int segIdxB, double fracAlongB)
            : this(new Point(x, y), segIdxA, fracAlongA, segIdxB, fracAlongB)
        {
        }


        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="popA"></param>
        /// <param name="popB"></param>
        public LineIntersection(PointOnPolyline popA, PointOnPolyline popB)
        {
            // The two points may differ here, and Point returns popA's.
            this.AIntersection = popA;
            this.BIntersection = popB;
        }


        /// <summary>
        /// This intersection is between A and B. Swap it to B and A.
        /// </summary>
        public LineIntersection SwapAB()
        {
            return new LineIntersection(BIntersection, AIntersection);
        }


        /// <summary>
        /// Compares the A location along the intersection line, by segment index and fraction,
        /// to see if int1 is before int2 (-1), at the same place (0), or after int2 (1).
        /// </summary>
        public static int CompareA(LineIntersection int1, LineIntersection int2)
        {
            // first compare the segment index of int1 to the segment index of int2.
            if (int1.AIntersection.SegmentIndex < int2.AIntersection.SegmentIndex)
            {
                // Segment index outranks fraction, so segment 2 at 0.9 sorts before segment 3 at
                // 0.1. NullIntersection's segment -1 sorts before any segment 0 or above. The
                // signature fits Comparison<LineIntersection>, so it can be passed straight to
                // List.Sort.
                return -1;
            }
            else if (int1.AIntersection.SegmentIndex > int2.AIntersection.SegmentIndex)
            {
                return 1;
            }

            // Fraction only breaks ties within one segment. Comparisons against NaN are false, so
            // a NaN fraction on the same segment yields 0.
            if (int1.AIntersection.Fraction < int2.AIntersection.Fraction)
            {
                return -1;
            }
            else if (int1.AIntersection.Fraction > int2.AIntersection.Fraction)
            {
                return 1;
            }

            return 0;
        }


        /// <summary>
        /// Compares the B location along the intersection line, by segment index and fraction,
        /// to see if int1 is before int2 (-1), at the same place (0), or after int2 (1).
        /// </summary>
        public static int CompareB(LineIntersection int1, LineIntersection int2)
        {
            // first compare the segment index of int1 to the segment index of int2.
            if (int1.BIntersection.SegmentIndex < int2.BIntersection.SegmentIndex)
            {
                // This applies CompareA's ordering to the B parts, so after SwapAB, CompareB gives
                // the order CompareA gave before.
                return -1;
            }
            else if (int1.BIntersection.SegmentIndex > int2.BIntersection.SegmentIndex)
            {
                return 1;
            }

            if (int1.BIntersection.Fraction < int2.BIntersection.Fraction)
            {
                return -1;
            }
            else if (int1.BIntersection.Fraction > int2.BIntersection.Fraction)
            {
                return 1;
            }

            return 0;
        }
    }
}
