/*
 * Holds rates, each measured per RateTimeDenominator of time, and integrates them into accumulated
 * amounts under one of two interpolation modes. In step mode (ApplyPointToPreviousSegment) each
 * point's rate covers the segment that ends at that point; in linear mode the rate varies between
 * neighbouring points. IntegrateSegment and the two partial-segment integrators are the building
 * blocks: ComputeAccumulation chains whole segments into a lazily cached running total, and
 * IntegrateInternal adds whole and partial pieces for an arbitrary window. The cached total feeds
 * SampleAccumulated, TimeToAccumulate, ResampleToPeriodAverage and the centre-of-mass statistics.
 * OnDataChanged evicts the cache so that the next query rebuilds it from the current ticks and
 * values.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;
using System.Linq;
using Utility;
using Utility.DataStructures;
using Utility.ErrorHandling;
using Utility.Units;

namespace Geospatial.PairedData
{
    public class RateTimeSeries :
        TimeSeries,
        IAccumulatedTimeSeries
    {
        /// <summary>
        /// Marks a missing value. Slope, Integrate and SampleAccumulatedDuring return it when a
        /// query falls outside the data, and ResampleToPeriodAverage tests for it when sampling.
        /// </summary>
        private const double NO_DATA_VALUE = -9999d;

        /// <summary>
        /// Builds the running total of integrated segments on first Acquire and keeps it until
        /// OnDataChanged calls Evict.
        /// </summary>
        private LazyThreadsafe<VirtualTimeSeries> _accumulationCreator;

        /// <summary>
        /// The length of time that each value is a rate over. Its Ticks serve as the unit when tick
        /// spans are converted to rate units throughout the class.
        /// </summary>
        public Time RateTimeDenominator { get; set; }

        public IReadOnlyList<double> AccumulatedValues
        {
            get { return _accumulationCreator.Acquire().Values; }
        }

        public RateTimeSeries(Time rateDenominator, InterpolationMethod method)
        {
            RateTimeDenominator = rateDenominator;
            InterpolationMethod = method;

            Init();
        }

        public RateTimeSeries(int capacity, Time rateDenominator, InterpolationMethod method)
            : base(capacity)
        {
            RateTimeDenominator = rateDenominator;
            InterpolationMethod = method;

            Init();
        }

        public RateTimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values, Time rateDenominator,
            InterpolationMethod method)
            : base(times, values)
        {
            RateTimeDenominator = rateDenominator;
            InterpolationMethod = method;

            Init();
        }

        /// <summary>
        /// Passes the tick and value buffers straight to the matching base constructor, rather than
        /// going through the DateTime sequences of the public constructor.
        /// </summary>
        protected RateTimeSeries(bool fakeArg, IList<long> dtTicks, IList<double> values, Time rateDenominator,
            InterpolationMethod method)
            : base(fakeArg, dtTicks, values)
        {
            RateTimeDenominator = rateDenominator;
            InterpolationMethod = method;

            Init();
        }

        public static RateTimeSeries CreateFromBuffers(IList<long> dtTicks, IList<double> values,
            Time rateDenominator, InterpolationMethod method)
        {
            // Exposes the protected buffer constructor, passing false for its first argument.
            return new RateTimeSeries(false, dtTicks, values, rateDenominator, method);
        }

        /// <summary>
        /// Builds a series whose value at every given time is noDataValue, with the times turned
        /// into ticks for the buffer path.
        /// </summary>
        public static RateTimeSeries NoDataTimeSeries(IList<DateTime> times, double noDataValue, Time rateDenominator,
            InterpolationMethod method)
        {
            var dts = times.Select(dt => dt.Ticks).ToList();
            var vals = Enumerable.Repeat(noDataValue, times.Count).ToList();

            return CreateFromBuffers(dts, vals, rateDenominator, method);
        }

        private void Init()
        {
            _accumulationCreator = new LazyThreadsafe<VirtualTimeSeries>(() =>
            {
                // _dtTicks is read when the factory runs, so a rebuild after Evict integrates the
                // current data.
                return new VirtualTimeSeries(_dtTicks, ComputeAccumulation());
            });
        }

        /// <summary>
        /// Returns the change in rate per rate unit across the segment that holds dt. It returns
        /// the no-data marker for fewer than two points or for a dt outside the first and last
        /// tick. For example, values 2 then 5 over 3 hours with an hourly denominator give 1.
        /// </summary>
        public double Slope(DateTime dt)
        {
            var dtTicks = dt.Ticks;
            if (_dtTicks.Count <= 1 || dtTicks < _dtTicks.First() || dtTicks > _dtTicks.Last())
            {
                return NO_DATA_VALUE;
            }

            int idx = Utility.MathHelpers.BinarySearch(_dtTicks, dtTicks);

            long start;
            long end;
            double val0;
            double val1;

            long denom = RateTimeDenominator.Ticks;

            // An exact hit on the first point has no previous point, so the first segment is used
            // instead.
            if (idx == 0)
            {
                start = _dtTicks[0];
                end = _dtTicks[1];
                val0 = _values[0];
                val1 = _values[1];
            }
            else if (idx > 0)
            {
                // An exact hit on a later point uses the segment that ends at that point.
                start = _dtTicks[idx - 1];
                end = _dtTicks[idx];
                val0 = _values[idx - 1];
                val1 = _values[idx];
            }
            else
            {
                // The complement of a negative search result is the insertion point, which is the
                // index of the first tick after dt. The segment therefore runs from idx - 1 to
                // idx.
                idx = ~idx;
                start = _dtTicks[idx - 1];
                end = _dtTicks[idx];
                val0 = _values[idx - 1];
                val1 = _values[idx];
            }

            long tickDiff = end - start;
            return (val1 - val0) / (tickDiff / (double)denom);
        }

        /// <summary>
        /// Returns the accumulated amount between two times, trimmed to the span of the data. For
        /// example, a constant 2 per hour over a 3-hour window gives 6, and the same window given
        /// end-first gives -6.
        /// </summary>
        public double Integrate(DateTime start, DateTime end)
        {
            var s = start.Ticks;
            var e = end.Ticks;

            if (s == e)
                return 0;

            bool reversed = false;
            if (s > e)
            {
                // Flip start and end
                var temp = s;
                s = e;
                e = temp;
                reversed = true;
            }
            
            var tStart = _dtTicks.First();
            var tEnd = _dtTicks.Last();

            // At most one point, or a window that lies wholly outside the data, leaves nothing to
            // integrate.
            if (_dtTicks.Count <= 1 || e <= tStart || s >= tEnd)
            {
                // Data not available
                return NO_DATA_VALUE;
            }

            if (s < tStart) s = tStart;
            if (e > tEnd) e = tEnd;

            var ret = IntegrateInternal(s, e);

            if (reversed)
            {
                // If ordered backwards, negate the result
                return -ret;
            }
            else
            {
                return ret;
            }
        }
        
        /// <summary>
        /// Integrates across the full span of the data with no trimming or no-data checks.
        /// </summary>
        public double Integrate()
        {
            return IntegrateInternal(_dtTicks.First(), _dtTicks.Last());
        }
        
        /// <summary>
        /// Both bounds must lie within the data span. A non-negative search result is an exact
        /// point; a negative one is complemented into the next point for the start and the previous
        /// point for the end. Whole segments from startIdx to endIdx are summed, and the gaps at
        /// each end are filled with partial pieces.
        /// </summary>
        private double IntegrateInternal(long tickStart, long tickEnd)
        {
            int startSegIdx = BinarySearchTime(tickStart);
            int endSegIdx = BinarySearchTime(tickEnd);

            int startIdx;
            if (startSegIdx >= 0) startIdx = startSegIdx;
            else startIdx = ~startSegIdx;

            int endIdx;
            if (endSegIdx >= 0) endIdx = endSegIdx;
            else endIdx = ~endSegIdx - 1;

            double total = 0;

            // Integrate full segments
            for (int i = startIdx; i < endIdx; i++)
            {
                total += IntegrateSegment(i);
            }

            // Partial pre segment
            if (startSegIdx < 0)
            {
                total += IntegratePartialPreSegmentInternal(startIdx, tickStart);
            }

            // Partial post segment
            if (endSegIdx < 0)
            {
                total += IntegratePartialPostSegmentInternal(endIdx, tickEnd);
            }

            // A window inside one segment got that segment's two partial pieces, which overlap by
            // the whole segment.
            if (startIdx > endIdx)
                total -= IntegrateSegment(endIdx);

            return total;
        }

        /// <summary>
        /// Computes the integral of the specified segment of the time series.
        /// </summary>
        /// <param name="segIdx">The index of the segment to integrate.</param>
        public double IntegrateSegment(int segIdx)
        {
            // Dividing both tick counts by the denominator ticks puts the segment length into rate
            // units.
            double scale = RateTimeDenominator.Ticks;
            if (InterpolationMethod == InterpolationMethod.ApplyPointToPreviousSegment)
            {
                double startTime = _dtTicks[segIdx] / scale;
                double endTime = _dtTicks[segIdx + 1] / scale;
                // In step mode the segment takes its end point's value. For example, a value of 3
                // per hour over a 2-hour segment gives 6.
                return (_values[segIdx + 1] * (endTime - startTime));
            }
            else if (InterpolationMethod == InterpolationMethod.Linear)
            {
                double startTime = _dtTicks[segIdx] / scale;
                double endTime = _dtTicks[segIdx + 1] / scale;
                double startVal = _values[segIdx];
                double endVal = _values[segIdx + 1];

                return Segment.Integrate(startTime, startVal, endTime, endVal);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Computes the integral from the start time to the end of the segment.
        /// </summary>
        /// <param name="pointIdx">Index of the first point within the segment. Equivalently, the segment index
        /// of the segment containing the specified tick.</param>
        /// <param name="tickStart">The start time of the partial segment, in 100-nanosecond increments.</param>
        protected double IntegratePartialPreSegmentInternal(int pointIdx, long tickStart)
        {
            double scale = RateTimeDenominator.Ticks;
            if (InterpolationMethod == InterpolationMethod.ApplyPointToPreviousSegment)
            {
                // Step mode uses the segment end value, _values[pointIdx], over the span from
                // tickStart to that point.
                double startTime = tickStart / scale;
                double endTime = _dtTicks[pointIdx] / scale;
                return (_values[pointIdx] * (endTime - startTime));
            }
            else if (InterpolationMethod == InterpolationMethod.Linear)
            {
                // Linear mode takes the value that QuerySegmentInternal gives at tickStart, then
                // integrates from there to the segment's end point.
                double startVal = QuerySegmentInternal(tickStart, pointIdx);
                double endVal = _values[pointIdx];

                return Segment.Integrate(tickStart / scale, startVal, _dtTicks[pointIdx] / scale, endVal);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Computes the integral from the start of the segment to the end time.
        /// </summary>
        /// <param name="pointIdx">Index of the first point within the segment. Equivalently, the segment index
        /// of the segment containing the specified tick.</param>
        /// <param name="tickEnd">The end time of the partial segment, in 100-nanosecond increments.</param>
        protected double IntegratePartialPostSegmentInternal(int pointIdx, long tickEnd)
        {
            double scale = RateTimeDenominator.Ticks;
            if (InterpolationMethod == InterpolationMethod.ApplyPointToPreviousSegment)
            {
                double startTime = _dtTicks[pointIdx] / scale;
                double endTime = tickEnd / scale;
                // Step mode still uses the segment's end value, _values[pointIdx + 1], because
                // that value covers the whole segment, including the part before tickEnd.
                return (_values[pointIdx + 1] * (endTime - startTime));
            }
            else if (InterpolationMethod == InterpolationMethod.Linear)
            {
                double startVal = _values[pointIdx];
                double endVal = QuerySegmentInternal(tickEnd, pointIdx + 1);

                return Segment.Integrate(_dtTicks[pointIdx] / scale, startVal, tickEnd / scale, endVal);
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// Entry i is the integral from the first point to point i, so entry 0 is 0 and the last
        /// entry is the total of the series. For example, two 2-hour segments with step values 1
        /// and 3 per hour give [0, 2, 8].
        /// </summary>
        private double[] ComputeAccumulation()
        {
            double[] accumslope = new double[Count];

            if (Count == 0)
            {
                return accumslope;
            }

            accumslope[0] = 0;
            double sum = 0;

            for (int i = 1; i < Count; i++)
            {
                sum += IntegrateSegment(i - 1);
                accumslope[i] = sum;
            }

            return accumslope;
        }

        public double SampleAccumulated(DateTime dt)
        {
            return _accumulationCreator.Acquire().Sample(dt);
        }

        public DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            return TimeToAccumulate_Internal(accumulatedYValue, AccumulatedValues, tiebreaker);
        }
        
        /// <summary>
        /// Finds the time within segment segIdx at which the running total reaches yValue. Step
        /// mode leaves this to the base class.
        /// </summary>
        protected override long InterpolateSegmentTime(IReadOnlyList<double> accumulatedValues, int segIdx, double yValue)
        {
            if (InterpolationMethod == InterpolationMethod.ApplyPointToPreviousSegment)
            {
                return base.InterpolateSegmentTime(accumulatedValues, segIdx, yValue);
            }
            else if (InterpolationMethod == InterpolationMethod.Linear)
            {
                int nextSegIdx = segIdx + 1;

                long startDt = _dtTicks[segIdx];
                long endDt = _dtTicks[nextSegIdx];
                double startTime = startDt / (double)RateTimeDenominator.Ticks;
                double endTime = endDt / (double)RateTimeDenominator.Ticks;

                // Each point carries its time in rate units, its running total and its rate, so
                // TimeAtPosition can solve for the time at which the running total of a linearly
                // varying rate reaches yValue. This can give two roots.
                var slopeSeg = new TimeSeriesSegment(
                    new TimeSeriesPoint(startTime, accumulatedValues[segIdx], _values[segIdx]),
                    new TimeSeriesPoint(endTime, accumulatedValues[nextSegIdx], _values[nextSegIdx])
                    );
                slopeSeg.TimeAtPosition(yValue, out var leftTimeOfSegment, out var rightTimeOfSegment);

                // The roots are converted back to ticks and truncated, then the first one that
                // falls within the segment's tick range is returned.
                long leftTime = (long)(leftTimeOfSegment * RateTimeDenominator.Ticks);
                long rightTime = (long)(rightTimeOfSegment * RateTimeDenominator.Ticks);

                if (leftTime >= startDt && leftTime <= endDt)
                {
                    return leftTime;
                }
                else if (rightTime >= startDt && rightTime <= endDt)
                {
                    return rightTime;
                }
                else
                {
                    // When neither root lies in the segment, the result is a tick count of 0.
                    return 0;
                }
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>
        /// A window that does not overlap the data returns the no-data marker. Otherwise the window
        /// is trimmed to the data and the result is the difference of two running-total samples.
        /// </summary>
        public double SampleAccumulatedDuring(DateTime start, DateTime end)
        {
            if (start >= EndTime || end <= StartTime)
                return NO_DATA_VALUE;

            if (start < StartTime)
                start = StartTime;
            if (end > EndTime)
                end = EndTime;

            return SampleAccumulated(end) - SampleAccumulated(start);
        }

        // Compute standard deviation by discretization
        public TimeSpan ComputeStandardDeviation()
        {
            // Compute center of mass
            DateTime center = AccumulatedTimeSeriesExtensions.CenterOfMass(this);

            // A centre of mass at the start time gives a zero spread and skips the sampling loop.
            if (center == StartTime)
                return new TimeSpan();

            TimeSpan len = EndTime - StartTime;
            // The span is split into intervals of 1/1000 of its length, measured in hours, so the
            // spread is in hours before it is turned back into a TimeSpan.
            TimeSpan interval = TimeSpan.FromHours(len.TotalHours / 1000);

            double variance = 0;
            for (int i = 0; i < 999; i++)
            {
                DateTime start = StartTime + TimeSpan.FromHours(interval.TotalHours * i);
                DateTime end = start + interval;

                // Each interval's accumulated amount weights the squared distance in hours from
                // its midpoint to the centre; the sum is divided by the whole amount.
                double sample = SampleAccumulatedDuring(start, end);
                DateTime mid = start + TimeSpan.FromHours(interval.TotalHours / 2);
                TimeSpan deltaTime = center - mid;
                variance += sample * (deltaTime.TotalHours * deltaTime.TotalHours);
            }

            // The weighted sum is divided by the last accumulated value, which is the total
            // amount.
            return TimeSpan.FromHours(System.Math.Sqrt(variance / AccumulatedValues.Last()));
        }

        public void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev)
        {
            // Compute center of mass
            DateTime center = AccumulatedTimeSeriesExtensions.CenterOfMass(this);

            if (center == StartTime)
            {
                leftStdDev = new TimeSpan();
                rightStdDev = new TimeSpan();
                return;
            }

            TimeSpan len = EndTime - StartTime;
            TimeSpan interval = TimeSpan.FromHours(len.TotalHours / 1000);

            double leftVariance = 0;
            double rightVariance = 0;
            for (int i = 0; i < 999; i++)
            {
                DateTime start = StartTime + TimeSpan.FromHours(interval.TotalHours * i);
                DateTime end = start + interval;

                double sample = SampleAccumulatedDuring(start, end);
                DateTime mid = start + TimeSpan.FromHours(interval.TotalHours / 2);
                TimeSpan deltaTime = center - mid;

                // A positive gap means the interval's midpoint lies before the centre, so its
                // weight goes to the left spread. Midpoints at or after the centre go to the
                // right.
                if (deltaTime.TotalHours > 0)
                {
                    leftVariance += sample * (deltaTime.TotalHours * deltaTime.TotalHours);
                }
                else
                {
                    rightVariance += sample * (deltaTime.TotalHours * deltaTime.TotalHours);
                }
            }

            // Each side is normalised by half the whole amount, which lies on each side of the
            // centre.
            double lStd = leftVariance / (AccumulatedValues.Last() / 2);
            double rStd = rightVariance / (AccumulatedValues.Last() / 2);

            double lStd2 = System.Math.Sqrt(lStd);
            double rStd2 = System.Math.Sqrt(rStd);

            leftStdDev = TimeSpan.FromHours(lStd2);
            rightStdDev = TimeSpan.FromHours(rStd2);
        }

        public void ShiftCenterOfMassTo(DateTime dt)
        {
            DateTime com = AccumulatedTimeSeriesExtensions.CenterOfMass(this);
            Shift(dt - com);
        }

        /// <summary>
        /// Turns each rate into the amount gathered over the period before its point. For example,
        /// 2 per hour over 3 hours gives 6. The first point has no previous period, so it gets 0,
        /// or its rate times forceFirstTimestep when that is given.
        /// </summary>
        public PeriodCumulativeTimeSeries ConvertToPeriodCumulative(TimeSpan? forceFirstTimestep = null)
        {
            PeriodCumulativeTimeSeries ret = new PeriodCumulativeTimeSeries(Count);

            if (Count == 0)
                return ret;

            double scale = RateTimeDenominator.Ticks;
            if (forceFirstTimestep == null || !forceFirstTimestep.HasValue)
            {
                ret.Add(_dtTicks[0], 0);
            }
            else
            {
                ret.Add(_dtTicks[0], _values[0] * (forceFirstTimestep.Value.Ticks / scale));
            }

            for (int i = 1; i < Count; i++)
            {
                long prevTimeTicks = _dtTicks[i - 1];
                // Dividing the tick gap by the denominator ticks gives the period in rate units.
                double timeConversionFactor = (_dtTicks[i] - prevTimeTicks) / scale;

                double val = _values[i];
                ret.Add(_dtTicks[i], val * timeConversionFactor);
            }

            return ret;
        }

        /// <summary>
        /// Gives each new time the average rate over the period since the previous new time. Each
        /// average is the change in running total divided by that period in rate units. The first
        /// entry is the point sample at the first time, or 0 when that sample is missing.
        /// </summary>
        public PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes,
            Time rateTimeDenominator)
        {
            if (newTimes == null)
            {
                throw new ArgumentNullException(nameof(newTimes));
            }
            if (newTimes.Count == 0)
            {
                throw new ArgumentException("No times provided");
            }

            var acc = _accumulationCreator.Acquire();
            var ys = new List<double>(newTimes.Count);

            double prevY = Sample(newTimes.First());
            if (prevY == NO_DATA_VALUE)
                ys.Add(0);
            else
                ys.Add(prevY);
            // ReturnZero makes a first time outside the data start from a total of 0. Later
            // samples use the default extrapolation, which is checked against the no-data marker
            // below.
            double accY = acc.Sample(newTimes.First(), ExtrapolationBehavior.ReturnZero);

            for (int i = 1; i < newTimes.Count; i++)
            {
                var currentAccY = acc.Sample(newTimes[i]);

                // When either running-total sample is missing, the point rate at this time is used
                // instead of an average, with 0 standing in for a missing rate.
                if (accY == NO_DATA_VALUE || currentAccY == NO_DATA_VALUE)
                {
                    // Sample at the point to fill.
                    var y = Sample(newTimes[i]);
                    if (y == NO_DATA_VALUE)
                        ys.Add(0);
                    else
                        ys.Add(y);
                }
                else
                {
                    // For example, totals of 4 and then 10 over a period whose divisor is 3 give
                    // an average of 2.
                    double y = currentAccY - accY;
                    // Clear out warp
                    y = System.Math.Round(y, 10);

                    // Find duration of this averaged element
                    TimeSpan dur = newTimes[i] - newTimes[i - 1];
                    // The duration is truncated to a whole multiple of 100 ticks before it is
                    // converted into rate units.
                    long durInTicks = dur.Ticks - (dur.Ticks % 100);
                    double divisor = rateTimeDenominator.FromTimespan(new TimeSpan(durInTicks));

                    // A zero-length period repeats the previous average instead of dividing by
                    // zero.
                    if (divisor == 0)
                    {
                        ys.Add(ys.Last());
                    }
                    else
                    {
                        y /= divisor;
                        ys.Add(y);
                    }
                }

                // The current total becomes the start of the next period, even when it was the
                // no-data marker, so the next step also falls back to a point sample.
                accY = currentAccY;
            }

            return new PeriodAverageTimeSeries(newTimes, ys, rateTimeDenominator);
        }

        public RateTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes)
        {
            return ResampleToPeriodAverage(newTimes, RateTimeDenominator);
        }

        /// <summary>
        /// Modifies the values of the time series in place to reflect those of the new units,
        /// and sets a new value for <see cref="RateTimeDenominator"/>.
        /// </summary>
        /// <param name="newTimeUnits">The new rate time denominator for the time series.</param>
        public void ConvertRate(Time newTimeUnits)
        {
            // The factor is the ratio of the new unit's ticks to the old. Going from per hour to
            // per day gives 24, so 2 per hour becomes 48 per day.
            double thisScale = RateTimeDenominator.Ticks;
            double fac = newTimeUnits.Ticks / thisScale;

            for (int i = 0; i < Count; i++)
            {
                _values[i] = _values[i] * fac;
            }

            // The accumulated amounts do not change: each value grows by the factor while each
            // duration in rate units shrinks by it. The cached running total therefore still
            // matches without an eviction.
            RateTimeDenominator = newTimeUnits;
        }
        
        public RateTimeSeries Clone()
        {
            return new RateTimeSeries(Times, Values, RateTimeDenominator, InterpolationMethod);
        }

        IAccumulatedTimeSeries IAccumulatedTimeSeries.Clone()
        {
            return Clone();
        }

        public double SampleRate(DateTime dt, Time rateTimeDenominator)
        {
            var sample = Sample(dt);

            // The conversion is skipped only when the same Time instance is passed. An equal but
            // distinct instance still goes through ConvertTo.
            if (ReferenceEquals(rateTimeDenominator, RateTimeDenominator))
                return sample;

            return RateTimeDenominator.ConvertTo(rateTimeDenominator, sample);
        }

        protected override void OnDataChanged()
        {
            base.OnDataChanged();

            // The running total depends on the ticks and values, so any data change has to drop it
            // before the next accumulated query.
            _accumulationCreator.Evict();
        }
    }
}
