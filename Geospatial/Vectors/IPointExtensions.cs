/*
 * Extends IPoint with DistanceTo, which passes both points' X and Y to Point.Distance.
 */
namespace Geospatial.Vectors
{
    public static class IPointExtensions
    {
        public static double DistanceTo(this IPoint a, IPoint b)
        {
            return Point.Distance(a.X, a.Y, b.X, b.Y);
        }
    }
}
