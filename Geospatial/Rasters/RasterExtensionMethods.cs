namespace Geospatial.Rasters
{
    /// <summary>
    /// Shared raster constants.
    /// </summary>
    public static class RasterExtensionMethods
    {
        /// <summary>The no-data value used for float rasters when none is given (the same value as Constants.NoDataF).</summary>
        public const float DefaultNoDataValue = -9999f;
    }
}
