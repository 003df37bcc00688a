/*
 * Wraps a time-series raster source as a time-series raster, either lazily over the source or from
 * bands read up front.
 */
using System;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public static class ITimeSeriesRasterProviderExtensions
    {
        public static ITimeSeriesRaster<T> AsTimeSeriesRasterizer<T>(this ITimeSeriesRasterProvider<T> datasource, bool readSourceAndDisconnect = false) where T : unmanaged, IEquatable<T>
        {
            // Reads every profile into memory now, so the result no longer needs the source; the
            // cost grows with ProfileCount.
            if (readSourceAndDisconnect)
            {
                var dsc = datasource.ProfileCount;
                var bands = Enumerable.Range(0, dsc).Select(t => datasource.ReadProfile(t)).ToArray();
                return new MultiBandRaster<T>(datasource.RasterDefinition, bands, datasource.NoDataValue).AsTimeSeriesRaster(datasource.Times.ToList());
            }
            return new TimeSeriesDataSourceRasterizer<T>(datasource);
        }
    }
}
