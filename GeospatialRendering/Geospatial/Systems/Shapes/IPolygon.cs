/*
 * Defines a polygon shape whose points are added, removed by value or cleared.
 */
using System.Collections.Generic;

namespace Geospatial.Systems.Shapes
{
    /// <summary>
    /// Represents a poly diagram object.
    /// </summary>
    public interface IPolygon : IShape
    {
        void AddPoint(Vectors.Point point);

        void AddPointRange(IList<Vectors.Point> pts);

        void RemovePoint(Vectors.Point point);

        void ClearPoints();

        #region Capacity mgmt

        public void SetCapacity(int capacity) { }

        #endregion
    }
}
