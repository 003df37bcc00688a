using System;
using System.Collections.Generic;
using System.Linq;

using Utility.Units;

namespace Geospatial.PairedData
{
    public partial class CumulativeTimeSeries : TimeSeries, IAccumulatedTimeSeries
    {
        /// <summary>
        /// Exposes the stored values directly as the accumulated totals.
        /// </summary>
        public IReadOnlyList<double> AccumulatedValues => Values;

        /// <summary>
        /// Repairs occurences of out-of-order cumulative values in a cumulative time series, which outside of dam tables, is rare. 
        /// This method adds the difference to the next non sentinel value, if a value is lower than the last non-sentinel values, propagating 
        /// such differece each time another occurence of the previous equaling value is found. 
        /// </summary>
        /// <param name="times">The list of DateTimes that represent the time the value were taken.</param>
        /// <param name="values">The list of values at said time.</param>
        /// <returns>If the supplied values are null or the count isn't the same, an ArgumentException is thrown. Otherwise, all non-valid sums are repaired by 
        /// propagating the difference via shifting the sums back into the 'non-sentinel zone'.</returns>
        public static CumulativeTimeSeries SanitizeAndBuild(IEnumerable<DateTime> times, IEnumerable<double> values)
        {
            // times and values are enumerated more than once, so they should be repeatable
            // sequences. At least one value is required, because valuesList[0] is read.
            if (times == null || values == null || times.Count() != values.Count())
            {
                throw new ArgumentException("Bad Times/Values arguments");
            }

            var valuesList = values.ToList();
            var shiftedAmount = 0.0;
            // The first value is never shifted and seeds lastValue.
            var lastValue = valuesList[0];
            for (int i = 1; i < valuesList.Count; i++)
            {
                var curr = valuesList[i];
                // -9999 marks a missing value. It is left in place and does not update lastValue.
                if (curr == -9999)
                    continue;
                // A value that is not above the last total is treated as a counter restart. It
                // adds to the running shift, and the total grows by that shift. Values 10, 20, 5,
                // 30 become 10, 20, 25, 35. A repeat of the last total also counts as a restart.
                if (curr + shiftedAmount > lastValue)
                {
                    valuesList[i] += shiftedAmount;
                    lastValue = curr + shiftedAmount;
                }
                else
                {
                    shiftedAmount += curr;
                    valuesList[i] = lastValue + shiftedAmount;
                    lastValue += shiftedAmount;
                }
            }
            return new CumulativeTimeSeries(times, valuesList);
        }

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="CumulativeTimeSeries"/> class.
        /// </summary>
        public CumulativeTimeSeries()
            : base()
        { }


        /// <summary>
        /// Initializes a new instance of the <see cref="CumulativeTimeSeries"/> class with an initial capacity.
        /// </summary>
        /// <param name="capacity">Initial number of spaces the timeseries should load.</param>
        public CumulativeTimeSeries(int capacity)
            : base(capacity)
        { }


        /// <summary>
        /// Initializes a new instance of the <see cref="CumulativeTimeSeries"/> class from the given times and values.
        /// </summary>
        /// <param name="times">The supplied times.</param>
        /// <param name="values">The supplied values.</param>
        public CumulativeTimeSeries(IEnumerable<DateTime> times, IEnumerable<Double> values)
            : base(times, values)
        { }

        #endregion

        /// <summary>
        /// Validates the data in the supplied collection to make sure the times are increasing and the sums are not out of order.
        /// </summary>
        private void ValidateData()
        {
            if (Count == 0) return;
            var prevTime = DateTime.MinValue;
            var prevVal = Double.MinValue;
            for (int i = 0; i < Count; i++)
            {
                var currTime = Times[i];
                var currVal = Values[i];
                // Times must strictly increase. Values must not decrease, except that a -9999 on
                // either side of a pair skips the check.
                if (currTime <= prevTime)
                    throw new Exception("Invalid Times Array");
                if (currVal != -9999 && prevVal != -9999 && currVal < prevVal)
                    throw new Exception("Invalid Values Array");
                prevTime = currTime;
                prevVal = currVal;
            }
        }


        /// <summary>
        /// Shift the center of mass of a cumulative time series to the supplied date.
        /// </summary>
        /// <param name="dt">The date to shift the center of mass of the time-series to.</param>
        public void ShiftCenterOfMassTo(DateTime dt)
        {
            // The shift passed is dt minus the center of mass.
            this.Shift(dt - this.CenterOfMass());
        }

        public RateTimeSeries ToPeriodAverage(Time rateTimeDenominator)
        {
            List<Double> rates = new List<Double>(this.Count);
            // The first time has no preceding interval, so its rate is 0.
            rates.Add(0);
            double denomTicks = rateTimeDenominator.Ticks;
            for (int i = 1; i < this.Count; i++)
            {
                var lastTime = this.Times[i - 1];
                var currTime = this.Times[i];
                var lastVal = this.Values[i - 1];
                var currVal = this.Values[i];
                if (currVal == -9999)
                {
                    rates.Add(-9999);
                    continue;
                }
                // Elapsed time in units of rateTimeDenominator. For example, 12 accumulated over 6
                // hours with a 1-hour denominator gives 2 per hour. Equal consecutive times divide
                // by zero.
                var denominator = (currTime - lastTime).Ticks / denomTicks;
                rates.Add((currVal - lastVal) / denominator);
            }
            // Each rate describes the interval that ends at its own time.
            return new RateTimeSeries(this.Times, rates, rateTimeDenominator, method: InterpolationMethod.ApplyPointToPreviousSegment);
        }

        /// <summary>
        /// Resamples this cumulative time series 
        /// </summary>
        /// <param name="newTimes">The times to compute the new values for</param>
        /// <returns>The accumulated amount in each period ending at the new times.</returns>
        public PeriodCumulativeTimeSeries Resample(IReadOnlyList<DateTime> newTimes)
        {
            if (newTimes == null) throw new ArgumentNullException(nameof(newTimes));
            var newValues = new List<Double>(newTimes.Count);
            // The first period runs from a sample at newTimes[0]. The first output is 0.
            var oldValue = this.SampleAccumulated(newTimes[0]);
            newValues.Add(0);
            for (int i = 1; i < newTimes.Count; i++)
            {
                var currTimeValue = this.SampleAccumulated(newTimes[i]);
                // When either end is -9999, the raw sample is stored instead of a difference.
                if (oldValue == -9999 || currTimeValue == -9999)
                {
                    newValues.Add(currTimeValue);
                }
                else
                {
                    newValues.Add(currTimeValue - oldValue);
                }
                oldValue = currTimeValue;
            }
            return new PeriodCumulativeTimeSeries(newTimes, newValues);
        }

        public PeriodCumulativeTimeSeries Clone()
        {
            // The copy is a PeriodCumulativeTimeSeries with the same times and per-period amounts,
            // not a CumulativeTimeSeries.
            var periodValues = new List<Double>(this.Count);
            var prevVal = 0.0;
            for (int i = 0; i < this.Count; i++)
            {
                var currVal = this.Values[i];
                periodValues.Add(currVal == -9999 ? currVal : currVal - prevVal);
                if (currVal != -9999) prevVal = currVal;
            }
            return new PeriodCumulativeTimeSeries(this.Times, periodValues);
        }

        IAccumulatedTimeSeries IAccumulatedTimeSeries.Clone() => this.Clone();

        #region IAccumulatedTimeSeries Methods
        public double SampleAccumulated(DateTime time) => base.Sample(time);

        /// <summary>
        /// Accumulation during a window is the difference of the two totals. For example, 40 at
        /// start and 55 at end give 15.
        /// </summary>
        public double SampleAccumulatedDuring(DateTime start, DateTime end) => SampleAccumulated(end) - SampleAccumulated(start);

        public DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            return TimeToAccumulate_Internal(accumulatedYValue, AccumulatedValues, tiebreaker);
        }
        #endregion


        protected override void OnDataChanged()
        {
            base.OnDataChanged();
        }
    }
}
