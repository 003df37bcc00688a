/*
 * Presents another accumulated series with every value and accumulated amount multiplied by a
 * ratio, without copying its data. Values and AccumulatedValues are mapped views over the base
 * lists. Sampling, duration and rate queries forward to the base and multiply the result, while
 * TimeToAccumulate divides the target by the ratio before asking the base. Times, start, end and
 * spread come straight from the base, because scaling leaves the timing unchanged. Scale changes
 * the shared ratio, which the mapped lists and later queries read on each call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Utility;
using Utility.DataStructures;
using Utility.Units;

namespace Geospatial.PairedData
{
    public class ScaledRateTimeSeries : IAccumulatedTimeSeries
    {
        private double _ratio;
        private IAccumulatedTimeSeries _baseTS;

        public IReadOnlyList<double> AccumulatedValues { get; }

        public IReadOnlyList<DateTime> Times => _baseTS.Times;

        public IReadOnlyList<double> Values { get; }

        public TimeSeriesDataBehavior Behavior => _baseTS.Behavior;

        public DateTime StartTime => _baseTS.StartTime;

        public DateTime EndTime => _baseTS.EndTime;

        public ScaledRateTimeSeries(IAccumulatedTimeSeries baseTS, double ratio)
        {
            _baseTS = baseTS;
            _ratio = ratio;
            // The lambda reads _ratio each time it is applied, so a later Scale call also changes
            // values read through this list.
            Values = new TranslatedList<double, double>(_baseTS.Values, d => d * _ratio);
            // This passes a function that fetches the base's accumulated list rather than the list
            // itself.
            AccumulatedValues = new TranslatedList<double, double>(() => _baseTS.AccumulatedValues, d => d * _ratio);
        }

        public IAccumulatedTimeSeries Clone()
        {
            // The clone wraps the same base series, so changes to the base show through both
            // wrappers.
            return new ScaledRateTimeSeries(_baseTS, _ratio);
        }

        public TimeSpan ComputeStandardDeviation()
        {
            // Scaling the values leaves their spread in time as it is.
            return _baseTS.ComputeStandardDeviation();
        }

        public void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev)
        {
            _baseTS.ComputeStandardDeviation(out leftStdDev, out rightStdDev);
        }

        public PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes, Time rateTimeDenominator)
        {
            throw new NotSupportedException();
        }

        public double Sample(DateTime time)
        {
            return ((ITimeSeries)_baseTS).Sample(time) * _ratio;
        }

        public double SampleAccumulated(DateTime dt)
        {
            return _baseTS.SampleAccumulated(dt) * _ratio;
        }

        public double SampleAccumulatedDuring(DateTime start, DateTime end)
        {
            return _baseTS.SampleAccumulatedDuring(start, end) * _ratio;
        }

        public double SampleRate(DateTime dt, Time rateTimeDenominator)
        {
            // The base converts the rate to the requested denominator first, and the scaled result
            // is then multiplied by the ratio.
            return _baseTS.SampleRate(dt, rateTimeDenominator) * _ratio;
        }

        public void Scale(double scaleFactor)
        {
            _ratio *= scaleFactor;
        }

        public void Shift(TimeSpan deltaTime)
        {
            throw new NotSupportedException();
        }

        public DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            // Dividing by the ratio maps the scaled target back to the base's amounts. For
            // example, a target of 10 at a ratio of 2 asks the base for the time at which it
            // reaches 5.
            return _baseTS.TimeToAccumulate(accumulatedYValue / _ratio, tiebreaker);
        }

        /// <summary>
        /// Samples each time in turn through the single-time Sample, so each value carries the
        /// current ratio.
        /// </summary>
        public double[] Sample(IList<DateTime> times)
        {
            double[] ret = new double[times.Count];
            for (int i = 0; i < ret.Length; i++)
            {
                ret[i] = Sample(times[i]);
            }
            return ret;
        }
    }
}
