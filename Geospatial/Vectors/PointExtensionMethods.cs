using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public static class PointExtensionMethods
    {
        /// <summary>The bounding extent of the points (as PointCollection.ComputeExtent).</summary>
        public static Extent ComputeExtent(this IList<Point> points)
        {
            return PointCollection.ComputeExtent(points);
        }
    }
}
