/*
 * Exposes a polygon's vertices and segments, plus index stepping to the next or previous vertex.
 */
using System.Collections.Generic;
using Utility;
using Utility.DataStructures;

namespace Geospatial.Vectors
{
    #region public interfaces

    public interface IPolygon
    {
        IReadOnlyList<Point> Points { get; }
        IReadOnlyList<Segment> Segments { get; }
        int NextPointIndex(int ptIdx);
        int PreviousPointIndex(int ptIdx);
    }

    #endregion
}
