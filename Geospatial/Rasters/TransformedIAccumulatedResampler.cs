/*
 * Lets an accumulated resampler defined in its own coordinate system answer requests made on
 * another grid. Each request is mapped through the inverse transformer and evaluated by the
 * wrapped resampler in its native coordinates. The result is then warped back onto the requested
 * grid, while time metadata, the no-data value and units pass straight through.
 */
using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Wraps an accumulated resampler that has its own absolute coordinate system (like a cartesian system or geographic), to apply to a
    /// reference grid (projection).
    /// </summary>
    class TransformedIAccumulatedResampler : IAccumulatedResampler<float>
    {
        #region Fields

        private readonly IAccumulatedResampler<float> _resampler;
        protected readonly ISpatialTransformer _transformer;
        /// <summary>
        /// The inverse of _transformer, computed once in the constructor. Callers' grids and points
        /// are mapped through it into the wrapped source's coordinates.
        /// </summary>
        protected readonly ISpatialTransformer _reversed;
        #endregion

        #region ISurface-like implementation



        /// <summary>
        /// The wrapped source's extent, transformed onto the reference grid.
        /// </summary>
        public Extent ValidExtent
        {
            // Recomputed on every read by transforming the source extent forward.
            get { return _resampler.ValidExtent.Transform(_transformer); }
        }

        public float? NoDataValue
        {
            get { return _resampler.NoDataValue; }
        }

        public IReadOnlyList<DateTime> Times
        {
            get { return _resampler.Times; }
        }

        public bool HasDiscreteTimesteps
        {
            get { return _resampler.HasDiscreteTimesteps; }
        }

        public TimeSeriesDataType NativeDataType
        {
            get { return _resampler.NativeDataType; }
        }
        #endregion

        #region IAccumulatedRasterSource Members

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            var reversedArgs = args.Transform(_reversed);
       
            // A fresh buffer for the result in source coordinates, sized by the transformed grid
            // rather than the caller's grid.
            float[] tmpData = null;
            _resampler.ResampleAccumulated(reversedArgs, start, end, ref tmpData);
            // WarpData resamples from the transformed grid back onto args.Raster and fills
            // outData.
            RasterOperations.WarpData(reversedArgs.Raster, tmpData, args.Raster, ref outData, _reversed);
        }



        public void ResampleRates(ResampleArgs args, DateTime time, ref float[] outData)
        {
            var reversedArgs = args.Transform(_reversed);

            float[] tmpData = null;
            _resampler.ResampleRates(reversedArgs, time, ref tmpData);
            RasterOperations.WarpData(reversedArgs.Raster, tmpData, args.Raster, ref outData, _reversed);
        }


        #endregion
        #region <IPointSeriesTarget> implementation

        public RateTimeSeries SampleRateTimeSeries(Vectors.Point pt)
        {
            // A single point goes through the same inverse mapping as the grids.
            pt = _reversed.Transform(new Vectors.Point[] { pt })[0];
            return _resampler.SampleRateTimeSeries(pt);
        }

        #endregion


        #region Constructors

        public TransformedIAccumulatedResampler(IAccumulatedResampler<float> resampler, ISpatialTransformer transformer)
        {
            _resampler = resampler;
            _transformer = transformer;
            _reversed = transformer.GetInvertedTransformer();
        }
        #endregion


        public Time TimeDenominator
        {
            get { return _resampler.TimeDenominator; }
        }
    }
}
