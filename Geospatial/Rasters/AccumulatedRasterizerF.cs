/*
 * Builds a per-cell rate time series cache for a fixed raster and answers accumulation and rate
 * requests from it. The constructor samples the wrapped accumulator at every cell center once, so
 * all later calls read only CellTimeSeriesRates. Each request fills a thread-local, raster-sized
 * buffer cell by cell in parallel, then resamples that buffer onto the target raster described by
 * the caller's ResampleArgs.
 */
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Rasters.Processing;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Threading;
using Utility.Units;
using Utility;
using Geospatial.Rasterizers;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A resampling class for producing operating on accumulated points. This class is lazy-evaluated
    /// and will generate a Rate Time Series for each pixel in the passed RasterDefinition. As time is sampled,
    /// the time series is sampled and the resampled data is returned in the various Resample(...) 
    /// implementations.
    /// </summary>
    internal class AccumulatedRasterizerF : IAccumulatedRasterizer<float>
    {
        #region Fields
        /// <summary>
        /// Chunk size handed to every Utility.Parallel.SmartFor call in this class.
        /// </summary>
        protected const int ParallelLoopSize = 256;
        /// <summary>
        /// Each thread gets its own CellCount-sized array, so calls on different threads do not
        /// share scratch space; every cell is overwritten on each call, so it is never cleared.
        /// </summary>
        protected ThreadLocal<float[]> _rasterSizedBuffer;
        #endregion Fields

        #region Properties
        public RasterDefinition RasterDefinition { get; }
        public Extent ValidExtent => RasterDefinition.Extent;
        public IAccumulatedResampler<float> Accumulator { get; }
        public RateTimeSeries[] CellTimeSeriesRates { get; private set; }
        /// <summary>
        /// Also used to pre-fill output buffers through EnsureBuffer before resampling.
        /// </summary>
        public float? NoDataValue => -9999;
        public System.Collections.Generic.IReadOnlyList<System.DateTime> Times => Accumulator.Times;
        public bool HasDiscreteTimesteps => true;
        public TimeSeriesDataType NativeDataType => Accumulator.NativeDataType;
        public Time TimeDenominator => Accumulator.TimeDenominator;
        #endregion Properties

        #region Constructor
        public AccumulatedRasterizerF(IAccumulatedResampler<float> accum, RasterDefinition def)
        {
            RasterDefinition = def;
            Accumulator = accum;
            _rasterSizedBuffer = new ThreadLocal<float[]>(() => new float[this.RasterDefinition.CellCount]);
            // Must run before any resample call; construction cost grows with CellCount because
            // every cell queries the accumulator here.
            InitializePixelTimeSeries();
        }

        private void InitializePixelTimeSeries()
        {
            CellTimeSeriesRates = new RateTimeSeries[RasterDefinition.CellCount];
            Utility.Parallel.SmartFor(RasterDefinition.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    // Each iteration writes only its own index, so the parallel chunks never touch
                    // the same array slot.
                    Point pt = RasterDefinition.CellCenter(i);
                    CellTimeSeriesRates[i] = Accumulator.SampleRateTimeSeries(pt);
                }
            }, ParallelLoopSize);
        }
        #endregion Constructor

        #region Implementation of AccumulatedRasterizer
        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            // The output is prepared with -9999 here, which is why the internal method turns off
            // buffer initialization for the resample step.
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            ResampleAccumulatedInternal(args, start, end, outData);
        }

        protected void ResampleAccumulatedInternal(ResampleArgs args, DateTime startDt, DateTime endDt, float[] outData)
        {
            float[] buf = _rasterSizedBuffer.Value;
            Utility.Parallel.SmartFor(RasterDefinition.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    RateTimeSeries ts = this.CellTimeSeriesRates[i];
                    // The double result from the cell's series is narrowed to float for the
                    // buffer.
                    buf[i] = (float)ts.SampleAccumulatedDuring(startDt, endDt);
                }
            }, ParallelLoopSize);

            // Work on a clone so the caller's args keep their own InitializeBufferToNoData
            // setting.
            ResampleArgs subArgs = args.Clone();
            subArgs.InitializeBufferToNoData = false;
            RasterOperations.Resample(RasterDefinition, buf, subArgs, ref outData);
        }

        /// <summary>
        /// Goes straight to the accumulator rather than the cached cell series, so the point need
        /// not lie on a cell center.
        /// </summary>
        public RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            return Accumulator.SampleRateTimeSeries(pt);
        }

        public void ResampleRates(ResampleArgs args, DateTime dt, ref float[] outData)
        {
            // Same pattern as ResampleAccumulated: fill the output with no-data, build the
            // full-raster buffer, then resample it.
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            float[] buf = _rasterSizedBuffer.Value;

            Utility.Parallel.SmartFor(RasterDefinition.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    RateTimeSeries ts = this.CellTimeSeriesRates[i];
                    // Rates are sampled in the units reported by TimeDenominator.
                    buf[i] = (float)ts.SampleRate(dt, TimeDenominator);
                }
            }, ParallelLoopSize);

            ResampleArgs subArgs = args.Clone();
            subArgs.InitializeBufferToNoData = false;
            RasterOperations.Resample(this.RasterDefinition, buf, subArgs, ref outData);
        }
        #endregion Implementation of AccumulatedRasterizer
    }
}
