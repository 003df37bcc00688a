/*
 * Stores a time series as two parallel lists: ticks in strictly increasing order and one value per
 * tick. It answers samples by exact lookup or by linear interpolation between neighbours. Add,
 * Insert, Shift(Func) and Scale change the lists and then call OnDataChanged, which clears the
 * cached sign summary that Behavior rebuilds on demand through CheckDataBehavior. Every lookup
 * binary-searches the tick list, so each query path depends on the ordering that Add and Insert
 * enforce. The value -9999 serves as the no-data marker in sampling, in the sign summary, in
 * summation and in cloning.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Transformers;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Math = Utility.MathHelpers;

namespace Geospatial.PairedData
{
    public class TimeSeries
        : IDiscreteTimeSeries
    {
        /// <summary>
        /// Tick counts in strictly increasing order, where index i pairs with index i of _values.
        /// </summary>
        protected IList<long> _dtTicks;
        protected IList<double> _values;

        /// <summary>
        /// Only Add(long, double) checks this flag, and once it is true appends throw.
        /// </summary>
        protected bool _frozen;

        private TimeSeriesDataBehavior _behavior;
        /// <summary>
        /// Computed lazily: the first read after construction or after OnDataChanged runs
        /// CheckDataBehavior over all values, and later reads return the cached struct, whose
        /// Initialized starts false by default.
        /// </summary>
        public TimeSeriesDataBehavior Behavior
        {
            get
            {
                if(!_behavior.Initialized)
                    _behavior = CheckDataBehavior();
                return _behavior;
            }
        }


        public IReadOnlyList<DateTime> Times { get; }
        public IReadOnlyList<double> Values { get; }
#region ITimeSeries
        // Access Properties
        public int Count => _dtTicks.Count;
        /// <summary>
        /// On an empty series FirstOrDefault yields 0, so StartTime and EndTime both become
        /// DateTime.MinValue instead of throwing.
        /// </summary>
        public DateTime StartTime => new DateTime(_dtTicks.FirstOrDefault());
        public DateTime EndTime => new DateTime(_dtTicks.LastOrDefault());

        public InterpolationMethod InterpolationMethod { get; set; }


        /// <summary>
        /// Starts empty with lists this object creates and owns, and Times is built over _dtTicks
        /// with a ticks-to-DateTime converter.
        /// </summary>
        public TimeSeries()
        {
            _dtTicks = new List<long>();
            _values = new List<double>();
            Times = new TranslatedList<long, DateTime>(
                _dtTicks, lng => new DateTime(lng)
                );
            Values = _values.AsReadOnly();
        }

        public TimeSeries(int capacity)
        {
            _dtTicks = new List<long>(capacity);
            _values = new List<double>(capacity);
            Times = new TranslatedList<long, DateTime>(_dtTicks, lng => new DateTime(lng) );
            Values = _values.AsReadOnly();
        }

        /// <summary>
        /// Copies both sequences into new lists, and callers must pass equal lengths in ascending
        /// time order because nothing here checks either.
        /// </summary>
        public TimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values)
        {
            _dtTicks= times.Select(dt => dt.Ticks).ToList();
            _values = values.ToList();
            Times = new TranslatedList<long, DateTime>(_dtTicks, lng => new DateTime(lng));
            Values = _values.AsReadOnly();
        }

        /// <summary>
        /// Throws when the counts differ, then copies both lists so later changes to the arguments
        /// do not reach this series.
        /// </summary>
        public TimeSeries(IList<long> timeInTicks, IList<double> values)
        {
            if (timeInTicks.Count != values.Count)
                throw new ArgumentException("Times/Values don't have the same length.");

            _dtTicks = timeInTicks.ToList();
            _values = values.ToList();
            Times = new TranslatedList<long, DateTime>(_dtTicks, lng => new DateTime(lng));
            Values = _values.AsReadOnly();
        }


        // FAKE ARG!
        protected TimeSeries(bool fakeArg, IList<long> dtTicks, IList<double> values)
        {
            // Keeps the caller's lists as the backing store without copying, so the series and the
            // caller share every later change, and the bool serves only to separate this overload
            // from the public tick-list one.
            _values = values;
            _dtTicks = dtTicks;

            Times = new TranslatedList<long, DateTime>(_dtTicks, lng => new DateTime(lng));
            Values = _values.AsReadOnly();
        }

        /// <summary>
        /// Wraps the given lists without copying them, so the caller must keep them equal in length
        /// with ticks ascending.
        /// </summary>
        public static TimeSeries CreateFromBuffers(IList<long> dtTicks, IList<double> values)
        {
            return new TimeSeries(false, dtTicks, values);
        }


        /// <summary>
        /// Builds one no-data entry per given time: for example, three times with -9999 give three
        /// entries that are all -9999.
        /// </summary>
        public static TimeSeries NoDataTimeSeries(IList<DateTime> times, double noDataValue)
        {
            var dtTicks = times.Select(dt => dt.Ticks).ToList();
            var values = Enumerable.Repeat(noDataValue, times.Count).ToList();

            return TimeSeries.CreateFromBuffers(dtTicks, values);
        }
        public static TimeSeries NoDataTimeSeries(IReadOnlyList<DateTime> times, double noDataValue)
        {
            var dtTicks = times.Select(dt => dt.Ticks).ToList();
            var values = Enumerable.Repeat(noDataValue, times.Count).ToList();

            return TimeSeries.CreateFromBuffers(dtTicks, values);
        }

        // Manipulation Properties
        public void Add(DateTime dt, double value)
        {
            Add(dt.Ticks, value);
        }
        /// <summary>
        /// Rejects a tick equal to or earlier than the last one so the list stays strictly
        /// increasing. For example, after 100, adding 100 throws while 101 is accepted.
        /// </summary>
        public void Add(long dtTickCount, double value)
        {
            if (_frozen)
                throw new Exception("This dataset is frozen, and should not be added to.");
            if (_dtTicks.Count > 0 && dtTickCount <= _dtTicks.Last())
                throw new ArgumentException("DateTime not added in-order");

            _dtTicks.Add(dtTickCount);
            _values.Add(value);
            OnDataChanged();
        }

        /// <summary>
        /// Adds pair by pair through Add, so an out-of-order time throws partway and leaves the
        /// earlier pairs of this call already added.
        /// </summary>
        public void AddRange(IList<DateTime> times, IList<double> values)
        {
            if (times == null || values == null || times.Count != values.Count)
                throw new ArgumentException("Bad time/value information for time-series.");

            for (int i = 0; i < times.Count; ++i)
            {
                Add(times[i], values[i]);
            }
        }

        public void Insert(DateTime dt, double value)
        {
            long ticks = dt.Ticks;

            // A non-negative result means the exact tick exists. Otherwise its complement is the
            // position that keeps the list sorted, so out-of-order arrivals that Add would reject
            // can be placed here.
            int idx = Math.BinarySearch(_dtTicks, ticks);
            if (idx >= 0)
                throw new ArgumentException("DateTime key already added to this collection.");

            idx = ~idx;
            _dtTicks.Insert(idx, ticks);
            _values.Insert(idx, value);
            OnDataChanged();
        }

        /// <summary>
        /// Every tick moves by the same amount, so order is kept, and Behavior reads only values,
        /// so the cached summary stays valid.
        /// </summary>
        public void Shift(TimeSpan ts)
        {
            long ticks = ts.Ticks;
            for (int t = 0; t < _dtTicks.Count; ++t)
                _dtTicks[t] += ticks;
        }

        /// <summary>
        /// The modifier must keep times strictly increasing, because nothing re-sorts the ticks
        /// afterwards and every lookup binary-searches them.
        /// </summary>
        public void Shift(Func<DateTime, DateTime> modifier)
        {
            for (int t = 0; t < Times.Count; ++t)
                _dtTicks[t] = modifier(Times[t]).Ticks;
            OnDataChanged();
        }

        /// <summary>
        /// Multiplies every value, -9999 entries included, then clears the cached Behavior since
        /// signs and zeros may change.
        /// </summary>
        public void Scale(double scaleFactor)
        {
            for (int t = 0; t < _values.Count; ++t)
                _values[t] = _values[t] * scaleFactor;
            OnDataChanged();
        }

        /// <summary>
        /// An override should still call the base so the cached Behavior is recomputed on the next
        /// read.
        /// </summary>
        protected virtual void OnDataChanged()
        {
            _behavior.Initialized = false;
        }
#endregion

#region IDiscreteTimeSeries
        /// <summary>
        /// Uses ReturnNoData, so an empty series or a time outside the range gives -9999.
        /// </summary>
        public double Sample(DateTime dt)
        {
            return this.Sample(dt, ExtrapolationBehavior.ReturnNoData);
        }

        /// <summary>
        /// Reads the stored value directly, with no interpolation and no range check beyond the
        /// list's own indexer.
        /// </summary>
        public double Sample(int timestepIndex)
        {
                return _values[timestepIndex];
        }
        
        protected int BinarySearchTime(long ticks)
        {
            int idx = Math.BinarySearch(_dtTicks, ticks);
            return idx;
        }

        /// <summary>
        /// The result takes one of four paths: -9999 for an empty series, the chosen extrapolation
        /// for times before the first or after the last tick, the stored value on an exact tick, or
        /// interpolation between the two surrounding points.
        /// </summary>
        public double Sample(DateTime dt, ExtrapolationBehavior extrapolate)
        {
            if (_dtTicks.Count == 0)
                return -9999;

            long ticks = dt.Ticks;
            if (ticks < _dtTicks.First())
            {
                if (extrapolate == ExtrapolationBehavior.ReturnNoData)
                    return -9999;
                else if (extrapolate == ExtrapolationBehavior.ReturnZero)
                    return 0.0;
                else if (extrapolate == ExtrapolationBehavior.NearestValue)
                    return _values.First();
                else if (extrapolate == ExtrapolationBehavior.ExtrapolateNearestSegment)
                    throw new NotImplementedException();
                else if (extrapolate == ExtrapolationBehavior.ThrowException)
                    throw new ArgumentException(
                           $"DateTime was out of range.");
                else
                    throw new NotImplementedException();
            }

            // Past the before-start check, a negative result complemented is the index of the
            // first later point, which is at least 1 here.
            int idx = BinarySearchTime(ticks);
            if (idx >= 0)
                return _values[idx];
            else
                idx = ~idx;

            // An insertion index equal to Count means the time lies past the last tick.
            if (idx == _dtTicks.Count)
            {
                if (extrapolate == ExtrapolationBehavior.ReturnNoData)
                    return -9999;
                else if (extrapolate == ExtrapolationBehavior.ReturnZero)
                    return 0.0;
                else if (extrapolate == ExtrapolationBehavior.NearestValue)
                    return _values.Last();
                else if (extrapolate == ExtrapolationBehavior.ExtrapolateNearestSegment)
                    throw new NotImplementedException();
                else if (extrapolate == ExtrapolationBehavior.ThrowException)
                    throw new ArgumentException(
                           $"DateTime was out of range.");
                else
                    throw new NotImplementedException();
            }

            // Here 0 < idx < Count, so idx-1 and idx are both valid neighbours.
            return QuerySegmentInternal(ticks, idx);
        }
        /// <summary>
        /// Weights each neighbour by elapsed fraction: ticks 0 and 10 with values 2 and 6 queried
        /// at 5 give fraction 0.5 and value 4. A -9999 neighbour is blended like any other number,
        /// and nextPtIdx must be at least 1.
        /// </summary>
        protected double QuerySegmentInternal(long ticks, int nextPtIdx)
        {
            int prevPtIdx = nextPtIdx - 1;
            double prevValue = _values[prevPtIdx];
            double nextValue = _values[nextPtIdx];

            double percBtwn = (double)(ticks - _dtTicks[prevPtIdx]) / (double)(_dtTicks[nextPtIdx] - _dtTicks[prevPtIdx]);
            double interpolatedValue = (percBtwn * nextValue) + ((1.0 - percBtwn) * prevValue);

            return interpolatedValue;
        }

        /// <summary>
        /// Puts each value into exactly one class: -9999 as no-data, 0 as zero, above 0 as
        /// positive, and anything else as negative, including NaN since all its comparisons fail.
        /// An empty series yields every flag false with Initialized set.
        /// </summary>
        private TimeSeriesDataBehavior CheckDataBehavior()
        {
            var behavior = new TimeSeriesDataBehavior();

            for (int i = 0; i < this.Count; ++i)
            {
                var val = this.Values[i];
                if (val == -9999)
                {
                    behavior.AnyNoData = true;
                }
                else if (val == 0.0)
                {
                    behavior.AnyZero = true;
                }
                else if (val > 0.0)
                {
                    behavior.AnyPositive = true;
                }
                else
                {
                    behavior.AnyNegative = true;
                }
            }

            behavior.Initialized = true;
            return behavior;
        }

        /// <summary>
        /// accumulatedValues must line up index for index with the ticks. Without negative values,
        /// running totals cannot fall, so the sorted-search path applies; otherwise the general
        /// path is taken.
        /// </summary>
        protected DateTime TimeToAccumulate_Internal(
            double yValue,
            IReadOnlyList<double> accumulatedValues,
            TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            if (this.Behavior.AnyNegative == false)
                return TimeToAccumulate_NonDecreasing(yValue, accumulatedValues, tiebreaker);
            else
                return TimeToAccumulate_General(yValue, accumulatedValues, tiebreaker);
        }


        /// <summary>
        /// Assumes accumulatedValues is non-decreasing, and marks out-of-range queries with
        /// DateTime.MinValue below the first total and DateTime.MaxValue above the last, without
        /// throwing.
        /// </summary>
        private DateTime TimeToAccumulate_NonDecreasing(
            double yValue,
            IReadOnlyList<double> accumulatedValues,
            TimeQueryTiebreaker tiebreaker)
        {

            // Condition when query value is greater/less than all accumulated values.
            double initialValue = accumulatedValues.First();
            if (yValue < initialValue)
                return DateTime.MinValue;
            double finalVal = accumulatedValues.Last();
            if (yValue > finalVal)
                return DateTime.MaxValue;


            // Find where the time-series matches the accumulated-value.
            int idx = Math.BinarySearch(accumulatedValues, yValue);
            // An exact hit counts as tied only when a neighbour holds the same total, and
            // this.Count bounds the forward check, so the totals must be as long as the series.
            if (idx >= 0)
            {
                bool tied = false;
                if (idx > 0 && accumulatedValues[idx - 1] == accumulatedValues[idx])
                    tied = true;
                else if (idx < this.Count - 1 && accumulatedValues[idx] == accumulatedValues[idx + 1])
                    tied = true;

                // Return exact time when there are no ties for this value.
                if (tied == false)
                    return new DateTime(_dtTicks[idx]);

                // Find the first/last times that equal the query value.
                Func<long> firstFunc = () =>
                { 
                    // Walks back to the earliest equal total: totals 1,3,3,3,5 hit at index 2
                    // return the tick of index 1.
                    for (int i = idx - 1; i >= 0; --i)
                    {
                        if (accumulatedValues[i] != yValue)
                            return _dtTicks[i + 1];
                    }
                    return _dtTicks[0];
                };
                // Walks forward to the latest equal total, index 3 in that example, and any
                // tiebreaker other than First or Last returns the tick midway between the two by
                // integer division.
                Func<long> lastFunc = () =>
                {
                    for (int i = idx + 1; i < this.Count; ++i)
                    {
                        if (accumulatedValues[i] != yValue)
                            return _dtTicks[i - 1];
                    }
                    return _dtTicks.Last();
                };

                // Handle ties.
                if (tiebreaker == TimeQueryTiebreaker.First)
                    return new DateTime(firstFunc());
                else if (tiebreaker == TimeQueryTiebreaker.Last)
                    return new DateTime(lastFunc());
                else
                    return new DateTime((firstFunc() + lastFunc()) / 2);
            }
            else
            {
                // Value falls between two other points.
                idx = (~idx) - 1;
                // ~idx - 1 is the last point below yValue, and the range checks above ensure a
                // next point exists. A flat segment never lands here, because a value inside it
                // would be an exact hit.
                return new DateTime(InterpolateSegmentTime(accumulatedValues, idx, yValue));
            }
        }

        private DateTime TimeToAccumulate_General(
            double yValue,
            IReadOnlyList<double> accumulatedValues,
            TimeQueryTiebreaker tieBreaker)
        {
            if (tieBreaker !=  TimeQueryTiebreaker.First
                && tieBreaker != TimeQueryTiebreaker.Last)
                throw new NotSupportedException();

            throw new NotImplementedException();
        }

        /// <summary>
        /// Virtual, so a subclass can change how a time is recovered within a segment; the base
        /// passes points segIdx and segIdx+1 to InterpolateTime.
        /// </summary>
        protected virtual long InterpolateSegmentTime(
            IReadOnlyList<double> accumulatedValues,
            int segIdx,
            double yValue)
        {
            int nextPtIdx = segIdx + 1;
            return InterpolateTime(_dtTicks[segIdx], _dtTicks[nextPtIdx],
                accumulatedValues[segIdx], accumulatedValues[nextPtIdx],
                yValue);
        }

        /// <summary>
        /// Inverts linear interpolation: t1=100, t2=200, val1=10, val2=30 and yValue 15 give
        /// fraction 0.25 and tick 125.
        /// </summary>
        protected static long InterpolateTime(long t1, long t2, double val1, double val2, double yValue)
        {
            double percBetween = (yValue - val1) / (val2 - val1);
            long dtTicks = t2 - t1;
            long computedTime = t1 + (long)((double)dtTicks * percBetween);

            return computedTime;
        }
#endregion

        /// <summary>
        /// Goes through the copying constructor, so the clone owns separate tick and value lists.
        /// </summary>
        public virtual TimeSeries Clone()
        {
            return new TimeSeries(_dtTicks, _values);
        }

        /// <summary>
        /// Runs the transformer on a copy of the values, passing -9999, so this series' own values
        /// are left unchanged.
        /// </summary>
        public virtual TimeSeries Clone(IValueTransformer<double> valueTransformer)
        {
            // Clone values
            var newVals = _values.ToArray();
            valueTransformer.Transform(newVals, -9999);



            // Return wrapped in constructor.
            return new TimeSeries(
                false, // Must use this constructor or the internal arrays will be cloned. Dumb.
                _dtTicks.ToList(),
                newVals.ToList()
                );
        }

        /// <summary>
        /// Compute summation at all time points. Ignores no-data values.
        /// </summary>
        /// <returns></returns>
        public double[] ComputeSummation()
        {
            double[] sum = new double[this.Count];
            double total = 0.0;
            for (int i = 0; i < this.Count; ++i)
            {
                double f = this.Values[i];
                // No-data entries add nothing but still record the running total, so values 2,
                // -9999, 3 give 2, 2, 5, and an empty series gives an empty array.
                if (f != -9999.0)
                    total += f;
                sum[i] = total;

            }
            return sum;
        }

        /// <summary>
        /// Each time goes through Sample(DateTime), so times outside the range come back as -9999.
        /// </summary>
        public double[] Sample(IList<DateTime> times)
        {
            var values = new double[times.Count];
            for (int i = 0; i < values.Length; ++i)
                values[i] = this.Sample(times[i]);
            return values;
        }
    }
}
