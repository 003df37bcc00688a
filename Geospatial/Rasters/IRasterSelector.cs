using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public interface IRasterSelector
    {
        /// <summary>
        /// Callers must check for null before using the returned definition.
        /// </summary>
        RasterDefinition GetAppropriateResampleRaster(Extent ext); // returns null if none appropriate found
        RasterDefinition GetAppropriateResampleRaster(Polygon poly);
    }
}
