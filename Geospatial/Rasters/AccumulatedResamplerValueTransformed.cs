/*
 * Wraps an accumulated resampler so that every value it produces goes through a value transformer.
 * Grid calls let the inner resampler fill the caller's array, then transform that array in place.
 * Point time series are copied, transformed and rebuilt. Most metadata passes straight through
 * from the inner resampler, but TimeDenominator reports the new time units given at construction.
 */
namespace Geospatial.Rasters
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using PairedData;
    using Transformers;
    using Utility.Units;
    using Vectors;

    internal class AccumulatedResamplerValueTransformed<T>
        : IAccumulatedResampler<T>
        where T : struct
    {
        private readonly IAccumulatedResampler<T> _resampler;
        private readonly IValueTransformer<T> _transformer;

        /// <summary>
        /// Typed views of the transformer, set once in the constructor. At most one is non-null,
        /// and only when T is float or double. SampleRateTimeSeries needs them because time series
        /// values are doubles.
        /// </summary>
        private readonly IValueTransformer<float> _xf;
        private readonly IValueTransformer<double> _xd;

        #region IAccumulatedResampler 

        public bool HasDiscreteTimesteps => _resampler.HasDiscreteTimesteps;

        public TimeSeriesDataType NativeDataType => _resampler.NativeDataType;

        public Extent ValidExtent => _resampler.ValidExtent;

        public T? NoDataValue => _resampler.NoDataValue;

        public IReadOnlyList<DateTime> Times => _resampler.Times;

        public Time TimeDenominator { get; }

        public AccumulatedResamplerValueTransformed(IAccumulatedResampler<T> resampler, IValueTransformer<T> transformer, Time newTimeUnits)
        {
            _resampler = resampler;
            _transformer = transformer;
            TimeDenominator = newTimeUnits;

            if (typeof(T) == typeof(float))
            {
                _xf = transformer as IValueTransformer<float>;
            }
            else if (typeof(T) == typeof(double))
            {
                _xd = transformer as IValueTransformer<double>;
            }
        }

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref T[] outData)
        {
            // The inner resampler must fill outData first. The transform then rewrites those cells
            // in place, and the no-data value is passed along with them.
            _resampler.ResampleAccumulated(args, start, end, ref outData);

            _transformer.Transform(outData, NoDataValue);
        }

        public void ResampleRates(ResampleArgs args, DateTime time, ref T[] outData)
        {
            _resampler.ResampleRates(args, time, ref outData);

            _transformer.Transform(outData, NoDataValue);
        }

        public RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            RateTimeSeries result = _resampler.SampleRateTimeSeries(pt);

            if (_xf != null)
            {
                // Values are narrowed to float for the float transformer and then widened back. A
                // value such as 0.1 therefore returns as 0.100000001490116, not the exact double.
                var values = result.Values.Select(d => (float)d).ToArray();
                // Boxing and then unboxing turns T? into float?, and a null no-data value stays
                // null.
                _xf.Transform(values, (object)NoDataValue as float?);
                return new RateTimeSeries(result.Times, values.Select(f => (double)f).ToList(), result.RateTimeDenominator, result.InterpolationMethod);
            }

            if(_xd != null)
            {
                var values = result.Values.ToArray();
                _xd.Transform(values, (object)NoDataValue as double?);
                return new RateTimeSeries(result.Times, values, result.RateTimeDenominator, result.InterpolationMethod);                
            }

            // Reached whenever T is neither float nor double.
            throw new NotImplementedException("Querying RateTimeSeries requires the base data type to be float or double at this time.");
        }
        #endregion
    }
}
