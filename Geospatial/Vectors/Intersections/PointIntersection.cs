/*
 * Holds a pair of point indices. PairCompararer compares pairs without regard to order, so (3, 7)
 * and (7, 3) count as the same intersection.
 */
using Utility.Extensions;

namespace Geospatial.Vectors.Intersections
{
    public struct PointIntersection
    {
        public int APointIndex;
        public int BPointIndex;
        public class PairCompararer : IEqualityComparer<PointIntersection>
        {
            public bool Equals(PointIntersection x, PointIntersection y)
            {
                return (x.APointIndex == y.APointIndex && x.BPointIndex == y.BPointIndex) ||
                    x.APointIndex == y.BPointIndex && x.BPointIndex == y.APointIndex;
            }
            public int GetHashCode(PointIntersection obj)
            {
                // Hashes the smaller index twice, so both orders of a pair hash alike: (3, 7) and
                // (7, 3) both give HashCode.Combine(3, 3).
                return obj.APointIndex < obj.BPointIndex
                    ? HashCode.Combine(obj.APointIndex, obj.APointIndex)
                    : HashCode.Combine(obj.BPointIndex, obj.BPointIndex);
            }
        }
    }
}
