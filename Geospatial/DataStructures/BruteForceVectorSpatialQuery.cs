/*
 * Answers point and extent queries by testing every stored point in turn and returning the list
 * positions of the matches, so results are exact and isApproximate is always false. The
 * constructor keeps the given list reference, so later changes to that list are seen by queries.
 */
namespace Geospatial.DataStructures
{
    using System.Collections.Generic;
    using Geospatial.Vectors;

    public class BruteForceVectorSpatialQuery : ISpatialQuery<int>
    {
        private IList<Point> _points;

        public IList<Point> Points => _points;

        public BruteForceVectorSpatialQuery(IList<Point> points)
        {
            _points = points;
        }

        /// <summary>
        /// Indices come out ascending because the scan runs in list order; an empty list is
        /// returned when no point passes CloseToXY.
        /// </summary>
        public List<int> GetElements(Point pt, double distance, out bool isApproximate)
        {
            var retVal = new List<int>();
            for (var i = 0; i < _points.Count; i++)
            {
                if (_points[i].CloseToXY(pt, distance))
                {
                    retVal.Add(i);
                }
            }

            // Not an approximate result
            isApproximate = false;
            return retVal;
        }

        /// <summary>
        /// Same scan as the distance query, with Extent.Contains as the test.
        /// </summary>
        public List<int> GetElements(Extent extent, out bool isApproximate)
        {
            var retVal = new List<int>();
            for (var i = 0; i < _points.Count; i++)
            {
                if (extent.Contains(_points[i]))
                {
                    retVal.Add(i);
                }
            }

            // Not an approximate result
            isApproximate = false;
            return retVal;
        }
    }
}
