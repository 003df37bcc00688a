/*
 * Holds per-period amounts, where each value is the quantity gathered since the previous time, and
 * derives from them a running total that the accumulated queries read. The running total is built
 * lazily from the tick list and ComputeSummation through a LazyThreadsafe creator.
 * EnsureAccumulated copies the built series into _accumulatedTimeSeries, and OnDataChanged clears
 * both the field and the creator so that the next read rebuilds them. ToPeriodAverage divides each
 * amount by its period length to give a RateTimeSeries. Resample samples the running total at new
 * times and takes differences to give a new cumulative series.
 */
using System;
using System.Collections.Generic;
using Utility;
using Utility.Units;
using Utility.ErrorHandling;

namespace Geospatial.PairedData
{
    public class PeriodCumulativeTimeSeries :
        TimeSeries,
        IAccumulatedTimeSeries
    {
        /// <summary>
        /// Marks a missing value. It is compared exactly in ToPeriodAverage and Resample, and
        /// SampleAccumulatedDuring returns it when the window lies outside the series.
        /// </summary>
        private const double NO_DATA_VALUE = -9999d;

        private LazyThreadsafe<VirtualTimeSeries> _accumulationCreator;
        /// <summary>
        /// Holds the last series acquired from _accumulationCreator. It is only valid after
        /// EnsureAccumulated has run and until OnDataChanged sets it to null.
        /// </summary>
        private VirtualTimeSeries _accumulatedTimeSeries;

        public IReadOnlyList<double> AccumulatedValues
        {
            get
            {
                EnsureAccumulated();
                return _accumulatedTimeSeries.Values;
            }
        }

        public PeriodCumulativeTimeSeries()
            : base()
        {
            Init();
        }

        public PeriodCumulativeTimeSeries(int capacity)
            : base(capacity)
        {
            Init();
        }

        public PeriodCumulativeTimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values)
            : base(times, values)
        {
            Init();
        }

        private void Init()
        {
            // The factory reads _dtTicks at build time rather than capturing a copy, so an evicted
            // creator rebuilds from the current data.
            _accumulationCreator = new LazyThreadsafe<VirtualTimeSeries>(() =>
            {
                return new VirtualTimeSeries(_dtTicks, ComputeSummation());
            });
        }

        /// <summary>
        /// Moves the whole series in time by the gap between its centre of mass and dt. For
        /// example, a centre at 06:00 and a dt of 09:00 shift every time by +3 hours.
        /// </summary>
        public void ShiftCenterOfMassTo(DateTime dt)
        {
            DateTime com = AccumulatedTimeSeriesExtensions.CenterOfMass(this);
            Shift(dt - com);
        }

        public TimeSpan ComputeStandardDeviation()
        {
            throw new NotSupportedException();
        }

        public void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev)
        {
            throw new NotSupportedException();
        }

        public double SampleRate(DateTime dt, Time rateTimeDenominator)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// The first output is 0 because the first amount has no preceding period to divide by.
        /// </summary>
        public RateTimeSeries ToPeriodAverage(Time rateTimeDenominator)
        {
            List<double> ys = new List<double>(this.Count);
            ys.Add(0);

            // The value is converted to double so the tick division below is fractional. A 6-hour
            // period with an hourly denominator gives 6, and an amount of 12 then becomes a rate
            // of 2.
            double timeScale = rateTimeDenominator.Ticks;
            for (int i = 1; i < this.Count; i++)
            {
                DateTime prevTime = Times[i - 1];
                DateTime time = Times[i];
                double y = Values[i];

                // A missing amount stays missing in the rate series instead of being divided.
                if (y == NO_DATA_VALUE)
                {
                    // No data
                    ys.Add(NO_DATA_VALUE);
                    continue;
                }

                // Compute time of averaged value
                double timeOfAverage = (time - prevTime).Ticks / timeScale;
                ys.Add(y / timeOfAverage);
            }

            // ApplyPointToPreviousSegment matches the meaning of each rate, which covers the
            // period that ends at its own time.
            return new RateTimeSeries(Times, ys, rateTimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);
        }

        /// <summary>
        /// newTimes[0] is read before the loop, so the list needs at least one time. If the running
        /// total samples 5, 8 and 12 at the new times, the output is [0, 3, 4].
        /// </summary>
        public PeriodCumulativeTimeSeries Resample(IList<DateTime> newTimes)
        {
            if (newTimes == null)
            {
                throw new ArgumentNullException(nameof(newTimes));
            }

            EnsureAccumulated();

            var ys = new List<double>(newTimes.Count);
            var prev = _accumulatedTimeSeries.Sample(newTimes[0]);
            ys.Add(0);
            for (int i = 1; i < newTimes.Count; i++)
            {
                var current = _accumulatedTimeSeries.Sample(newTimes[i]);

                // When either end is missing, the current sample is stored unchanged instead of as
                // a difference. This is the no-data value itself, or a raw running total when only
                // the previous sample was missing.
                if (prev == NO_DATA_VALUE || current == NO_DATA_VALUE)
                {
                    ys.Add(current);
                }
                else
                {
                    ys.Add(current - prev);
                }

                // prev advances even after a missing sample, so the next difference is taken from
                // this time.
                prev = current;
            }

            return new PeriodCumulativeTimeSeries(newTimes, ys);
        }

        public PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes, Time rateTimeDenominator)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Builds a new series from the same times and values. Its accumulation is built
        /// independently the first time it is read.
        /// </summary>
        public PeriodCumulativeTimeSeries Clone()
        {
            return new PeriodCumulativeTimeSeries(Times, Values);
        }

        IAccumulatedTimeSeries IAccumulatedTimeSeries.Clone()
        {
            return Clone();
        }

        public double SampleAccumulated(DateTime time)
        {
            EnsureAccumulated();
            return _accumulatedTimeSeries.Sample(time);
        }

        public double SampleAccumulatedDuring(DateTime start, DateTime end)
        {
            // A window that does not overlap the series returns the no-data marker. A window that
            // partly overlaps is trimmed to the series below.
            if (start >= EndTime || end <= StartTime)
                return NO_DATA_VALUE;

            if (start < StartTime)
                start = StartTime;
            if (end > EndTime)
                end = EndTime;

            // The result is the difference of two running-total samples. For totals of 4 at start
            // and 10 at end it returns 6.
            return SampleAccumulated(end) - SampleAccumulated(start);
        }

        public DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            return TimeToAccumulate_Internal(accumulatedYValue, AccumulatedValues, tiebreaker);
        }

        /// <summary>
        /// Acquire builds the series on first use or after Evict. The result is stored so that the
        /// callers above can read the field directly.
        /// </summary>
        private void EnsureAccumulated()
        {
            _accumulatedTimeSeries = _accumulationCreator.Acquire();
        }

        protected override void OnDataChanged()
        {
            base.OnDataChanged();

            // The field is cleared as well as the creator, because the field would otherwise keep
            // serving totals from the old data. The null-conditional allows this to run before
            // Init has assigned the creator.
            _accumulatedTimeSeries = null;
            _accumulationCreator?.Evict();
        }
    }
}
