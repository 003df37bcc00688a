/*
 * Defines a line shape as an ordered point list that can be edited by index, appended to and
 * trimmed from the end.
 */
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Systems.Shapes
{
    /// <summary>
    /// Represents a line diagram object.
    /// </summary>
    public interface ILine : IShape
    {
        /// <summary>
        /// Gets the number of points.
        /// </summary>
        int Count { get; }

        void AddPoint(double x, double y);

        void AddPoint(Point pt);

        void AddPointRange(IList<Point> pts);

        Point GetPoint(int idx);

        void RemovePoint(int idx);

        void UpdatePoint(int idx, double x, double y);

        void UpdatePoint(int idx, Point pt);

        void ClearPoints();

        void TrimPointsFromEnd(int count);

        #region Capacity mgmt

        /// <summary>
        /// By default this does nothing, so implementers may leave it out.
        /// </summary>
        public void SetCapacity(int capacity) { }

        #endregion
    }
}
