/*
 * Wraps another accumulated float resampler and runs an in-place value transform over every result
 * it returns. Time axis, extent, no-data value and native type all come from the wrapped
 * resampler. Each sampling call first delegates, then hands the filled buffer and the wrapped
 * no-data value to the transformer.
 */
using Geospatial.PairedData;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Units;

namespace Geospatial.Rasters
{
    internal class AccumulatedResamplerValueTransformed : IAccumulatedResampler<float>
    {
        private readonly IAccumulatedResampler<float> _resampler;
        private readonly ConverterDelegates.ConvertInPlaceNDV<float> _transformer;

        public event TimestepAddedEvent TimestepAdded 
        { 
            add { }
            remove { }
        }

        public bool HasDiscreteTimesteps => _resampler.HasDiscreteTimesteps;

        public PairedData.TimeSeriesDataType NativeDataType => _resampler.NativeDataType;

        public Vectors.Extent ValidExtent => _resampler.ValidExtent;

        public float? NoDataValue => _resampler.NoDataValue;

        public IReadOnlyList<DateTime> Times => _resampler.Times;

        /// <summary>
        /// Taken from the constructor's newTimeUnits rather than from the wrapped resampler.
        /// </summary>
        public Time TimeDenominator { get; }


        public AccumulatedResamplerValueTransformed(IAccumulatedResampler<float> resampler, ConverterDelegates.ConvertInPlaceNDV<float> transformer, Time newTimeUnits)
        {
            _resampler = resampler;
            _transformer = transformer;
            TimeDenominator = newTimeUnits;
        }

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            _resampler.ResampleAccumulated(args, start, end, ref outData);
            // The transform runs only after delegation, so it sees the final accumulated values;
            // it receives the no-data value alongside the buffer.
            _transformer(outData, NoDataValue);
        }

        public void ResampleRates(ResampleArgs args, DateTime time, ref float[] outData)
        {
            _resampler.ResampleRates(args, time, ref outData);
            _transformer(outData, NoDataValue);
        }

        public RateTimeSeries SampleRateTimeSeries(Vectors.Point pt)
        {
            var rawTs = _resampler.SampleRateTimeSeries(pt);
            // The transformer works on float arrays, so the double series is narrowed to float,
            // transformed, then widened back, and any precision beyond float is lost. Times, rate
            // denominator and interpolation method are reused from the raw series.
            var converted = rawTs.Values.Select(d => (float)d).ToArray();
            _transformer(converted, NoDataValue);
            return new RateTimeSeries(rawTs.Times, converted.Select(f => (double)f).ToList(), rawTs.RateTimeDenominator, rawTs.InterpolationMethod);
        }
    }
}
