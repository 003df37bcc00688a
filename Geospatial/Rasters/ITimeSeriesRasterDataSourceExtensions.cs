/*
 * Wraps a float time-series raster data source as a time-series raster that resamples by time.
 */
namespace Geospatial.Rasters
{
    public static class ITimeSeriesRasterDataSourceExtensions
    {
        public static ITimeSeriesRaster<float> AsTimeSeriesRasterizer(this ITimeSeriesRasterDataSource<float> datasource)
        {
            return new TimeSeriesDataSourceRasterizer(datasource);
        }
    }
}
