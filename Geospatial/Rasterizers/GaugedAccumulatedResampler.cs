/*
 * Resamples gauged rate time series onto raster cells, either as the rate at one time or as the
 * amount accumulated over a time window. A subclass supplies SampleRateTimeSeries, the rate series
 * for any point, and every raster method here samples that series at each cell center. Accumulated
 * and rate rasters are filled in parallel chunks. Rates are given per hour. Gauge validation and
 * the timestep list come from GaugedTimeSeriesResampler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasterizers
{
    public abstract class GaugedAccumulatedResampler : GaugedTimeSeriesResampler, IAccumulatedResampler<float>
    {
        public IList<AccumulatedGauge> Gauges { get; }

        public Time TimeDenominator => Time.Hours;

        public bool HasDiscreteTimesteps => true;

        public abstract RateTimeSeries SampleRateTimeSeries(Point pt);

        public TimeSeriesDataType NativeDataType => TimeSeriesDataType.Rate;

        /// <summary>
        /// A null gauge list reaches the base constructor as null, which throws ArgumentException
        /// before the ToList below runs.
        /// </summary>
        public GaugedAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator) :
            base(gauges?.Select(g => (TimeSeriesGauge)g).ToList(), interpolator)
        {
            // Keeps the gauges as AccumulatedGauge, next to the base class's TimeSeriesGauge list
            // of the same gauges.
            Gauges = gauges.ToList();
        }

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            // The buffer is ensured and prefilled with the no-data value first. It is then copied
            // to a local, because a lambda cannot capture a ref parameter.
            args.EnsureBuffer(ref outData, (float)NoDataValue);
            var data = outData;
            var raster = args.Raster;
            // for accumulated data we could use a Kaplan & Janda algorithm
            // Although that still requires computing for every point.
            Utility.Parallel.SmartFor(raster.CellCount, (startIdx, endIdx) =>
            {
                // endIdx is inclusive, so the loop runs up to and including it.
                for (int i = startIdx; i <= endIdx; i++)
                {
                    var pt = raster.CellCenter(i);
                    // Each cell gets the amount the rate series at its center accumulates between
                    // start and end.
                    data[i] = (float)SampleRateTimeSeries(pt).SampleAccumulatedDuring(start, end);
                }
            }, 4000);
        }

        protected override void ResampleInternal(RasterDefinition raster, DateTime time, float[] outData)
        {
            Utility.Parallel.SmartFor(raster.CellCount, (start, end) =>
            {
                for (int i = start; i <= end; i++)
                {
                    var pt = raster.CellCenter(i);
                    // Rates are expressed per hour, following TimeDenominator.
                    outData[i] = (float)SampleRateTimeSeries(pt).SampleRate(time, this.TimeDenominator);
                }
            }, 4000);
        }

        public void ResampleRates(ResampleArgs args, DateTime time, ref float[] outData)
        {
            // The base Resample prefills the buffer and then dispatches to the override above, so
            // the result is per-hour rates.
            this.Resample(args, time, ref outData);
        }

        // for time series surface, just sample at the rate at the gauge, with no interpolation
        public override TimeSeries SamplePointTimeSeries(Point pt) => SampleRateTimeSeries(pt);

        /// <summary>
        /// Holds -9999 at every timestep in Times, using the per-hour denominator. It replaces the
        /// base class's plain no-data series with a rate series.
        /// </summary>
        protected RateTimeSeries NoDataTimeSeries()
        {
            return new RateTimeSeries(Times, Enumerable.Repeat<double>(-9999, ProfileCount), TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);
        }
    }
}
