/*
 * Adds the raster definition of a time series raster to the accumulation behaviour of
 * TimeSeriesAccumulatorF.
 */
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility.Units;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Accumulated resampler over a time series raster that also exposes the raster's definition.
    /// </summary>
    class TimeSeriesRasterAccumulatorF : TimeSeriesAccumulatorF, IAccumulatedRasterizer<float>
    {
        /// <summary>
        /// This is the same object passed to the base constructor, kept here with its raster type
        /// so that RasterDefinition can be read from it.
        /// </summary>
        private readonly ITimeSeriesRaster<float> _ds;


        public RasterDefinition RasterDefinition
        {
            get { return _ds.RasterDefinition; }
        }
        #region Constructors

        public TimeSeriesRasterAccumulatorF(ITimeSeriesRaster<float> ds, TimeSeriesDataType dataType, Time timeUnits) : base(ds, dataType, timeUnits)
        {
            _ds = ds;
        }

        public TimeSeriesRasterAccumulatorF(ITimeSeriesRaster<float> ds, TimeSeriesDataType dataType, Time timeUnits, InterpolationMethod interp) : base(ds, dataType, timeUnits, interp)
        {
            _ds = ds;
     
        }
        #endregion
     
    }
}
