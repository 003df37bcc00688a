/*
 * Takes a point list through Initialize and answers a query point with index and weight arrays,
 * alongside a valid extent.
 */
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    #region Public Interfaces
    public interface ISpatialInterpolator
    {
        Extent ValidExtent { get; }
        void Initialize(IList<Point> points);
        void Query(Point queryPoint, out int[] indexes, out double[] weights);
    }
    #endregion
}
