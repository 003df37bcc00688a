/*
 * Declares one operation that returns a polygon buffered by a distance.
 */
using Utility;

namespace Geospatial.Vectors
{
    public interface IBufferPolygon
    {
        Polygon Buffer(Polygon input, double distance);
    }
}
