/*
 * JSON form of a bounding box from the USGS product service, bound to the service's minX, maxX,
 * minY and maxY keys, which AsExtent turns into an Extent.
 */
using Geospatial.Vectors;
using System.Text.Json.Serialization;

namespace Geospatial.IO.Network.USGS
{
    public class BoundingBoxJson
    {
        [JsonPropertyName("minX")]
        public double MinX { get; set; }
        [JsonPropertyName("maxX")]
        public double MaxX { get; set; }
        [JsonPropertyName("minY")]
        public double MinY { get; set; }
        [JsonPropertyName("maxY")]
        public double MaxY { get; set; }

        public Extent AsExtent()
        {
            return new Extent(MinX, MaxX, MinY, MaxY);
        }
    }
}
