/*
 * Defines a segment by two settable endpoints of any point type.
 */
using Utility;

namespace Geospatial.Vectors
{
    #region Interfaces
    public interface ISegment<PT> where PT : IPoint
    {
        PT PointA { get; set; }
        PT PointB { get; set; }
    }
    #endregion
}
