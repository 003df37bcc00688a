/*
 * Turns query times into weights, which are lists of index and factor pairs. Evaluated against a
 * value array aligned with the stored ticks and summed, they give a rate at an instant or an
 * accumulation over an interval. The collection holds only sorted ticks and never the values, so
 * one set of weights can be reused across value arrays. TimeSeriesDataType chooses whether values
 * are read as Amount, Rate or Delta, RateTimeDenominator sets the time unit for divisions, and
 * ExtrapolationBehavior decides what out-of-range queries do. AddCombineWeights merges adjacent
 * entries while GetAccumulationWeights builds its list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.DataStructures;
using Utility.Units;
using Math = Utility.MathHelpers;

namespace Geospatial.PairedData
{
    public class TimestepCollection
    {
        /// <summary>
        /// Held by reference rather than copied, and it must be ascending for the binary searches
        /// below.
        /// </summary>
        private readonly IList<long> _dtTicks;
        public IReadOnlyList<DateTime> Times { get; }
        public int Count => _dtTicks.Count;
        public DateTime StartTime => new DateTime(_dtTicks.FirstOrDefault());
        public DateTime EndTime => new DateTime(_dtTicks.LastOrDefault());
        public ExtrapolationBehavior ExtrapolationBehavior { get; private set; }
        public TimeSeriesDataType TimeSeriesDataType { get; set; }
        public TimestepCollection(IEnumerable<DateTime> times, TimeSeriesDataType dt) 
            : this(times.Select(t => t.Ticks).ToList(), dt) { }
        /// <summary>
        /// The Rate branches handle only ApplyPointToPreviousSegment, where a point's value covers
        /// the segment that ends at it.
        /// </summary>
        public InterpolationMethod InterpolationMethod { get; set; } = InterpolationMethod.ApplyPointToPreviousSegment;


        /// <summary>
        /// Segment lengths are divided by this unit's Ticks, so weights come out per unit of this
        /// Time instead of per tick.
        /// </summary>
        public Time RateTimeDenominator { get; set; } = Time.Hours;

        public TimestepCollection(IList<long> ticks, TimeSeriesDataType dt)
        {
            _dtTicks = ticks;
            this.TimeSeriesDataType = dt;
            Times = new TranslatedList<long, DateTime>(_dtTicks, lng => new DateTime(lng));
        }

        /// <summary>
        /// Yields up to two weights whose evaluated sum is the rate at dt. Outside the tick range
        /// both are NullWeight: ReturnNoData and ReturnZero return them, ThrowException throws
        /// ArgumentException, and the remaining cases throw.
        /// </summary>
        public void GetRateWeights(DateTime dt, 
            out TsWeight weight1, out TsWeight weight2)
        {
            var ticks = dt.Ticks;
            if (ticks < _dtTicks.First() || ticks > _dtTicks.Last())
            {
                weight1 = TsWeight.NullWeight;
                weight2 = TsWeight.NullWeight;

                if (this.ExtrapolationBehavior == ExtrapolationBehavior.ReturnNoData 
                    || this.ExtrapolationBehavior == ExtrapolationBehavior.ReturnZero)
                    return;
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.NearestValue)
                {
                    if (ticks < _dtTicks.First())
                        weight1 = new TsWeight(0, 1.0);
                    else
                        weight1 = new TsWeight(this.Count - 1, 1.0);
                    throw new NotImplementedException();
                }
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.ExtrapolateNearestSegment)
                    throw new NotImplementedException();
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.ThrowException)
                    throw new ArgumentException(
                    $"DateTime was out of range.");
                else
                    throw new NotImplementedException();
            }

            // A hit gives the point's own index, and a miss complemented gives the next later
            // point, which is at least 1 since dt lies within range.
            int idx = BinarySearchTime(ticks);
            long dTicks = this.RateTimeDenominator.Ticks;

            // Amount-based approach is an average-value approach.
            if (this.TimeSeriesDataType == TimeSeriesDataType.Amount)
            {
                // A hit on the first tick closes no segment, so there is no earlier point to
                // difference against.
                if (idx == 0)
                {
                    weight1 = TsWeight.NullWeight;
                    weight2 = TsWeight.NullWeight;
                    return;
                }
                // No shortcuts here.
                if (idx < 0)
                {
                    idx = ~idx;
                }

                // Conversion factor.
                var denominator = ((double)(_dtTicks[idx] - _dtTicks[idx - 1]) / 
                    (double)dTicks);

                // Evaluated together these give (v[idx] − v[idx−1]) / denominator: for example, a
                // segment two units long yields weights −0.5 and 0.5.
                weight1 = new TsWeight(idx-1, -1/ denominator);
                weight2 = new TsWeight(idx, 1 / denominator);
            }
            // Stage or Flow = "Value"
            else if (this.TimeSeriesDataType == TimeSeriesDataType.Rate)
            {
                if (this.InterpolationMethod != InterpolationMethod.ApplyPointToPreviousSegment)
                    throw new NotImplementedException();
                if (idx < 0)
                {
                    idx = ~idx;
                }

                // The value at the point at or after dt applies to the whole segment ending there,
                // at weight 1.
                weight1 = new TsWeight(idx, 1.0);
                weight2 = TsWeight.NullWeight;
            }
            else if (this.TimeSeriesDataType == TimeSeriesDataType.Delta)
            {
                // As with Amount, the first tick ends no segment, so both weights are null.
                if (idx == 0)
                {
                    weight1 = TsWeight.NullWeight;
                    weight2 = TsWeight.NullWeight;
                    return;
                }
                if (idx < 0)
                {
                    idx = ~idx;
                }
                // Conversion factor.
                var denominator = ((double)(_dtTicks[idx] - _dtTicks[idx - 1]) /
                    (double)dTicks);

                // Spreads the next point's value over its segment length: a segment of four units
                // gives weight 0.25.
                weight1 = new TsWeight(idx, 1 / denominator);
                weight2 = TsWeight.NullWeight;
            }
            else
            {
                throw new NotImplementedException();
            }
        }


        /// <summary>
        /// Adds a weight to the list, merging it into the last weight when both share an index
        /// and dropping that weight when the two cancel out.
        /// </summary>
        private static void AddCombineWeights(List<TsWeight> weights, TsWeight newWeight)
        {
            if (weights.Count == 0)
            {
                weights.Add(newWeight);
                return;
            }

            TsWeight prevWeight = weights[weights.Count - 1];
            // Merges only with the last entry, so a repeated index that is not adjacent stays as
            // two entries. For example, (3, 0.5) then (3, −1) become (3, −0.5), while (3, 1) then
            // (3, −1) remove the entry.
            if (prevWeight.Index == newWeight.Index)
            {
                double sum = prevWeight.Weight + newWeight.Weight;
                if (sum == 0.0)
                {
                    weights.RemoveAt(weights.Count - 1);
                    return;
                }
                weights[weights.Count - 1] = new TsWeight(prevWeight.Index, sum);
            }
            else
            {
                weights.Add(newWeight);
            }
        }

        /// <summary>
        /// Returns weights whose evaluated sum is the accumulation between startDt and endDt, with
        /// thisUb holding the start ticks and thisLb the end ticks.
        /// </summary>
        public List<TsWeight> GetAccumulationWeights(DateTime startDt, DateTime endDt)
        {
            List<TsWeight> weights = new List<TsWeight>();

            // queryboundary is the larger of the time-series bounds and the "accumulate" bounds.
            var thisUb = startDt.Ticks;
            var thisLb = endDt.Ticks;

            // TimeSeries Bounds
            var myLb = _dtTicks.First();
            var myUb = _dtTicks.Last();

            // Narrow / Increase window as dictated by overlaps / containments.
            if (thisUb < myLb)
                thisUb = myLb;
            // A start before the first tick moves up to it and an end past the last tick moves
            // down to it, so the interval never reaches beyond the stored points.
            if (thisLb > myUb)
                thisLb = myUb;

            // Resolve no-data weighting.
            if (thisLb <= myLb || thisUb >= myUb)
            {
                // After clamping, this catches an end at or before the first tick or a start at or
                // after the last, where no segment overlaps, and ReturnNoData or ReturnZero then
                // return the empty list.
                if (this.ExtrapolationBehavior == ExtrapolationBehavior.ReturnNoData
                    || this.ExtrapolationBehavior == ExtrapolationBehavior.ReturnZero)
                    return weights;
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.NearestValue)
                    throw new NotImplementedException();
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.ExtrapolateNearestSegment)
                    throw new NotImplementedException();
                else if (this.ExtrapolationBehavior == ExtrapolationBehavior.ThrowException)
                    throw new ArgumentException(
                    $"DateTime was out of range.");
                else
                    throw new NotImplementedException();
            }


            // Find positions of points that we are interested in.
            var lbIdx = BinarySearchTime(thisUb);
            // Both results keep their sign, so later steps can tell whether each bound fell
            // exactly on a tick.
            var ubIdx = BinarySearchTime(thisLb);

            // Convert the index into a file index
            int lbFileIdx = lbIdx;
            // lbFileIdx is the first point at or after the start.
            if (lbFileIdx < 0)
                lbFileIdx = ~(lbIdx);
            // ubFileIdx is the last point at or before the end, one less than the insertion index
            // on a miss.
            int ubFileIdx = ubIdx;
            if (ubFileIdx < 0)
                ubFileIdx = ~(ubIdx) - 1;


            // Get denominator for converting values to weights.
            long dTicks = this.RateTimeDenominator.Ticks;

            // Amount-based approach is an average-value approach.
            if (this.TimeSeriesDataType == TimeSeriesDataType.Amount)
            {
                // Implement the amount approach as the average rate during the timestep.
                // The value at the end of the time-step is used as the rate.
                // Set the value of the left/bottom weight - partial timestep
                if (lbIdx < 0)
                {
                    // With the middle and end steps, this branch sums to the value interpolated at
                    // the end minus the value at the start. For ticks 0,10,20,30, start 5 and end
                    // 25, the weights come out as (0,−0.5), (1,−0.5), (2,0.5), (3,0.5).
                    var partTsDenominator = (_dtTicks[lbFileIdx] - _dtTicks[lbFileIdx - 1]);
                    var timestepPerc = ((double)thisUb - (double)_dtTicks[lbFileIdx - 1]) / partTsDenominator;
                    var weight = 1 - timestepPerc;

                    // Accumulate remaining percent of timestep
                    weights.Add(new TsWeight(lbFileIdx - 1, -1 * weight));
                    // Accumulate timestep for rate weighting.
                    weights.Add(new TsWeight(lbFileIdx, weight));
                }

                // Rate weighting in the middle.
                AddCombineWeights(weights, new TsWeight(lbFileIdx, -1.0));
                // The −1 merges with the partial start weight on lbFileIdx, and when start and end
                // sit on the same tick the −1 and +1 cancel, leaving the list empty.
                AddCombineWeights(weights, new TsWeight(ubFileIdx, 1.0));
                // Set the value of the right/upper weight - partial timestep.
                if (ubIdx < 0)
                {
                    // Takes the fraction of the end's segment already passed and moves that share
                    // from ubFileIdx onto ubFileIdx+1.
                    var partTsDenominator = (_dtTicks[ubFileIdx + 1] - _dtTicks[ubFileIdx]);
                    var timestepPerc = ((double)thisLb - (double)_dtTicks[ubFileIdx]) / partTsDenominator;

                    // Add value at bottom of timestep by taking negative of the entire timestep afterwards.
                    AddCombineWeights(weights, new TsWeight(ubFileIdx, -timestepPerc));
                    // Add value of end position of weight back in difference.
                    AddCombineWeights(weights, new TsWeight(ubFileIdx + 1, timestepPerc));
                }
            }

            // Stage or Flow-based approach uses a previous-value approach.
            else if (this.TimeSeriesDataType == TimeSeriesDataType.Rate)
            {
                if (this.InterpolationMethod != InterpolationMethod.ApplyPointToPreviousSegment)
                    throw new NotImplementedException();

                if (lbIdx < 0)
                {
                    // Accumulate remaining percent of timestep
                    var lastSegTime = _dtTicks[lbFileIdx] - thisUb;
                    // The start's partial segment ends at lbFileIdx, whose value covers it,
                    // weighted by the time from start to that point in rate units.
                    weights.Add(new TsWeight(lbFileIdx, lastSegTime / (double)dTicks));
                }

                // Each whole segment is credited to its ending point, weighted by its length in
                // rate units.
                for (int idx = lbFileIdx + 1; idx <= ubFileIdx; ++idx)
                {
                    var timestepTicks = (_dtTicks[idx] - _dtTicks[idx - 1]);
                    weights.Add(new TsWeight(idx, timestepTicks / (double)dTicks));
                }

                // When start and end share a segment (lbIdx == ubIdx), ubFileIdx+1 equals
                // lbFileIdx, so lastSegTime is measured back from that point and comes out
                // negative. For ticks 0 and 10, start 2 and end 7, the merge gives (10−2) + (7−10)
                // = 5 ticks over dTicks on index 1.
                if (ubIdx < 0)
                {
                    // Accumulate remaining percent of timestep
                    var lastSegTime = thisLb - _dtTicks[lbIdx == ubIdx ? ubFileIdx + 1 : ubFileIdx];
                    AddCombineWeights(weights, new TsWeight(ubFileIdx + 1, lastSegTime / (double)dTicks));
                }
            }
            // Delta is a singular computation
            else if (this.TimeSeriesDataType == TimeSeriesDataType.Delta)
            {
                if (lbIdx < 0)
                {
                    var lastSegTime = _dtTicks[lbFileIdx] - thisUb;
                    var currSegTime = _dtTicks[lbFileIdx] - _dtTicks[lbFileIdx - 1];
                    // Delta weights are shares of a segment instead of time, so a whole segment
                    // counts 1 and a partial one counts its covered fraction.
                    weights.Add(new TsWeight(lbFileIdx, (double)lastSegTime / currSegTime));
                }

                for (int idx = lbFileIdx + 1; idx <= ubFileIdx; ++idx)
                {
                    weights.Add(new TsWeight(idx, 1.0));
                }

                if (ubIdx < 0)
                {
                    // In the same-segment case, ticks 0 and 10 with start 2 and end 7 give 0.8 and
                    // −0.3. Both are appended with Add, so index 1 appears twice and the evaluated
                    // sum is 0.5.
                    var lastSegTime = thisLb - _dtTicks[lbIdx == ubIdx ? ubFileIdx + 1 : ubFileIdx];
                    var currSegTime = _dtTicks[ubFileIdx + 1] - _dtTicks[ubFileIdx];
                    weights.Add(new TsWeight(ubFileIdx + 1, (double)lastSegTime / currSegTime));
                }
            }
            else
            {
                throw new NotImplementedException();
            }


            return weights;
        }

        /// <summary>
        /// Both overloads search the tick list, and callers read a negative result as the
        /// complement of the insertion point.
        /// </summary>
        protected int BinarySearchTime(DateTime dt)
        {
            int idx = Math.BinarySearch(_dtTicks, dt.Ticks);
            return idx;
        }
        protected int BinarySearchTime(long ticks)
        {
            int idx = Math.BinarySearch(_dtTicks, ticks);
            return idx;
        }
    }
}
