/*
 * Interpolates accumulated gauges at a point by aligning every gauge's series on one center of
 * mass, averaging the aligned rates by spatial weight, then moving the result to a weighted center
 * of mass. The constructor runs InitializeAlignedGauges once to fill the aligned series, their
 * shared time grid, each gauge's center of mass and its left and right standard deviations; each
 * later sample only reads that state. SampleRateTimeSeries chooses between the plain shift and an
 * advanced variant, which also stretches each side of the center toward weighted standard
 * deviations. RebalanceWeightsForTemporal drops gauges whose center of mass equals their start
 * time before the shift targets are averaged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    public class McCormackAccumulatedResampler : GaugedAccumulatedResampler
    {
        /// <summary>
        /// Read-only list of time series gauges, aligned to the same set of timestamps with NoData backfills.
        /// </summary>
        private List<RateTimeSeries> _alignedGauges;

        /// <summary>
        /// Gauge CoM timeshifts from the aligned baseline CoM.
        /// </summary>
        private List<TimeSpan> _alignedTimeshifts;

        /// <summary>
        /// The filtered, ordered timestamps of all gauges after they have been aligned to the baseline CoM.
        /// </summary>
        private List<DateTime> _alignedInputTimes;

        /// <summary>
        /// The CoM values of the gauges
        /// </summary>
        private List<DateTime> _gaugeCenterOfMass;

        /// <summary>
        /// The baseline CoM that all gauges are aligned to.
        /// </summary>
        private DateTime _baselineCoM;

        /// <summary>
        /// Left and right standard deviations of each unshifted gauge series, indexed like Gauges.
        /// </summary>
        private List<Tuple<TimeSpan, TimeSpan>> _gaugeStdDevs;

        public TimeShiftMethod TimeShiftMethod { get; set; }

        /// <summary>
        /// Without limitExtent the valid extent is Extent.Infinite, and a null interpolator is
        /// replaced by an InverseDistanceInterpolator.
        /// </summary>
        public McCormackAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator, TimeShiftMethod tsMethod = TimeShiftMethod.McCormack, Extent? limitExtent = null) : base(gauges, interpolator)
        {
            TimeShiftMethod = tsMethod;
            if (limitExtent != null)
            {
                ValidExtent = limitExtent.Value;
            }
            else
            {
                ValidExtent = Extent.Infinite;
            }

            if (interpolator != null)
            {
                SpatialInterpolator = interpolator;
            }
            else
            {
                SpatialInterpolator = new InverseDistanceInterpolator(1, double.MaxValue);
            }

            InitializeAlignedGauges();
        }

        private void InitializeAlignedGauges()
        {
            _alignedGauges = new List<RateTimeSeries>(Gauges.Count);

            _alignedTimeshifts = new List<TimeSpan>();
            _gaugeCenterOfMass = new List<DateTime>();
            _gaugeStdDevs = new List<Tuple<TimeSpan, TimeSpan>>();

            List<IAccumulatedTimeSeries> aligned = new List<IAccumulatedTimeSeries>(Gauges.Count);

            // The first gauge's center of mass is the baseline, so Gauges must not be empty.
            _baselineCoM = Gauges.First().TimeSeries.CenterOfMass();

            for (int gIdx = 0; gIdx < Gauges.Count; gIdx++)
            {
                AccumulatedGauge g = Gauges[gIdx];
                IAccumulatedTimeSeries clone = g.TimeSeries;
                DateTime gCoM = clone.CenterOfMass();
                _gaugeCenterOfMass.Add(gCoM);

                // Example: with a baseline of 12:00 and a gauge center of mass of 15:00, that
                // gauge is shifted by -3 h.
                TimeSpan timeshift = _baselineCoM - gCoM;
                _alignedTimeshifts.Add(timeshift);

                // The shift is applied to the Clone() result, while the center of mass and
                // standard deviations are computed from the unshifted series.
                IAccumulatedTimeSeries aligned_clone = clone.Clone();
                aligned_clone.Shift(timeshift);
                aligned.Add(aligned_clone);

                clone.ComputeStandardDeviation(out TimeSpan left, out TimeSpan right);
                _gaugeStdDevs.Add(new Tuple<TimeSpan, TimeSpan>(left, right));
            }

            // The union of all shifted times, sorted, deduplicated and thinned to
            // TimeSpanFilterTolerance, is the one grid every aligned gauge is resampled onto.
            // Index tIdx therefore means the same instant in every _alignedGauges entry.
            _alignedInputTimes = aligned.SelectMany(g => g.Times).OrderBy(dt => dt).Distinct().ToList();
            _alignedInputTimes = TimeSeriesResampleMethods.Filter(_alignedInputTimes, TimeSpanFilterTolerance);

            for (int gIdx = 0; gIdx < aligned.Count; gIdx++)
            {
                _alignedGauges.Add((RateTimeSeries)aligned[gIdx].ResampleToPeriodAverage(_alignedInputTimes, TimeDenominator));
            }
        }

        public override RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            // Any other TimeShiftMethod value throws NotImplementedException.
            if (TimeShiftMethod == TimeShiftMethod.McCormack)
            {
                return SamplePoint_McCormackShift(pt);
            }
            else if (TimeShiftMethod == TimeShiftMethod.AdvancedMcCormack)
            {
                return SamplePoint_AdvancedMcCormackShift(pt);
            }
            else
            {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Averages the aligned rates on the shared grid by spatial weight, then shifts the series
        /// so its center of mass lands on the baseline plus the weighted average of each gauge's
        /// offset from the baseline.
        /// </summary>
        protected virtual RateTimeSeries SamplePoint_McCormackShift(Point pt)
        {
            SpatialInterpolator.Query(pt, out int[] indexes, out double[] weights);
            if (indexes.Length == 0)
            {
                return NoDataTimeSeries();
            }

            RateTimeSeries ts = new RateTimeSeries(TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);

            // Uses the spatial weights before rebalancing, so gauges later left out of the shift
            // still add their rates.
            for (int tIdx = 0; tIdx < _alignedInputTimes.Count; tIdx++)
            {
                double val_t = 0;
                for (int idx = 0; idx < indexes.Length; idx++)
                {
                    double w = weights[idx];
                    if (w == 0)
                    {
                        continue;
                    }

                    int gIdx = indexes[idx];
                    val_t += _alignedGauges[gIdx].Values[tIdx] * w;
                }

                // A negative RoundSamplesTo turns rounding off.
                if (RoundSamplesTo >= 0)
                {
                    val_t = Math.Round(val_t, RoundSamplesTo);
                }

                ts.Add(_alignedInputTimes[tIdx], val_t);
            }

            double weightedAvgCoMShiftHours = 0;
            RebalanceWeightsForTemporal(ref indexes, ref weights);
            for (int idx = 0; idx < indexes.Length; idx++)
            {
                int gIdx = indexes[idx];
                // Example: baseline 12:00, gauge A at 14:00 with weight 0.75 and gauge B at 10:00
                // with weight 0.25 give +1.5 - 0.5 = +1 h, so the new center is 13:00. If
                // rebalancing removed every gauge, the sum stays 0 and the center stays on the
                // baseline.
                weightedAvgCoMShiftHours += (_gaugeCenterOfMass[gIdx] - _baselineCoM).TotalHours * weights[idx];
            }

            var newCoM = _baselineCoM + TimeSpan.FromHours(weightedAvgCoMShiftHours);
            ts.ShiftCenterOfMassTo(newCoM);
            return ts;
        }

        /// <summary>
        /// Same averaging and shift as the plain method. It then remaps every time around the new
        /// center so that each side's spread goes from the series' own standard deviation to the
        /// weighted average of the gauges' deviations.
        /// </summary>
        protected virtual RateTimeSeries SamplePoint_AdvancedMcCormackShift(Point pt)
        {
            SpatialInterpolator.Query(pt, out int[] indexes, out double[] weights);
            if (indexes.Length == 0)
            {
                return NoDataTimeSeries();
            }

            RateTimeSeries ts = new RateTimeSeries(TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);

            // apply weighted average of depths to the baseline time-scale.
            for (int tIdx = 0; tIdx < _alignedInputTimes.Count; tIdx++)
            {
                double val_t = 0;
                for (int idx = 0; idx < indexes.Length; idx++)
                {
                    double w = weights[idx];
                    if (w == 0)
                    {
                        continue;
                    }

                    int gIdx = indexes[idx];
                    val_t += _alignedGauges[gIdx].Values[tIdx] * w;
                }

                if (RoundSamplesTo >= 0)
                {
                    val_t = Math.Round(val_t, RoundSamplesTo);
                }

                ts.Add(_alignedInputTimes[tIdx], val_t);
            }

            RebalanceWeightsForTemporal(ref indexes, ref weights);

            // When rebalancing leaves no gauge, the series keeps the baseline timing, with no
            // shift and no stretch.
            if (indexes == null || indexes.Length == 0)
            {
                return ts;
            }

            double weightedAvgCoMShiftHours = 0;
            double leftTargetHours = 0;
            double rightTargetHours = 0;
            for (int idx = 0; idx < indexes.Length; idx++)
            {
                int gIdx = indexes[idx];
                weightedAvgCoMShiftHours += (_gaugeCenterOfMass[gIdx] - _baselineCoM).TotalHours * weights[idx];
                leftTargetHours += _gaugeStdDevs[gIdx].Item1.TotalHours * weights[idx];
                rightTargetHours += _gaugeStdDevs[gIdx].Item2.TotalHours * weights[idx];
            }

            DateTime newCoM = _baselineCoM + TimeSpan.FromHours(weightedAvgCoMShiftHours);
            ts.ShiftCenterOfMassTo(newCoM);

            // The spreads are measured after the shift, so they refer to the same center used in
            // the remap.
            ts.ComputeStandardDeviation(out TimeSpan left, out TimeSpan right);
            double leftBaseHours = Math.Abs(left.TotalHours);
            double rightBaseHours = Math.Abs(right.TotalHours);

            // if either are zero, we can't  interpolate stretching, just return shifted TS.
            if (leftBaseHours == 0 || rightBaseHours == 0)
            {
                // Both spreads divide the offsets below, so a zero on either side leaves the
                // series shifted but not stretched.
                return ts;
            }

            // now interpolate the final space.
            ts.Shift(baseDt =>
            {
                // The center stays fixed, and each side scales by target over base spread.
                // Example: with the center at 12:00, a left base of 2 h and a left target of 3 h,
                // 11:00 is half the base spread and moves to 10:30.
                if (baseDt == newCoM)
                {
                    return baseDt;
                }

                double baseOffsetHours = (baseDt - newCoM).TotalHours;
                if (baseOffsetHours < 0)
                {
                    double pctOfBaseLeft = -baseOffsetHours / leftBaseHours;
                    double targetHoursFromCoM = pctOfBaseLeft * leftTargetHours;
                    return newCoM - TimeSpan.FromHours(targetHoursFromCoM);
                }
                else
                {
                    double pctOfBaseRight = baseOffsetHours / rightBaseHours;
                    double targetHoursFromCoM = pctOfBaseRight * rightTargetHours;
                    return newCoM + TimeSpan.FromHours(targetHoursFromCoM);
                }
            });

            return ts;
        }

        /// <summary>
        /// Keeps only gauges whose center of mass differs from their start time and rescales their
        /// weights to sum to 1. If every gauge is kept, both arrays are left untouched and not
        /// rescaled. If none is kept or the kept weights sum to zero, both arrays become empty.
        /// </summary>
        private void RebalanceWeightsForTemporal(ref int[] indexes, ref double[] weights)
        {
            // now, we need to rebalance the spatial interpolated weighting.
            // this is because, in temporal flooding analysis, only reporting gauges that cover the
            // full state timespan should be used. regions not covered by a gauge DateTimeInterval
            // should be reweighted. 
            double originalWeight = 0;
            // Counts the kept gauges and sizes the compacted arrays below.
            int zeroCount = 0;
            for (int i = 0; i < indexes.Length; i++)
            {
                int gIdx = indexes[i];
                if (_gaugeCenterOfMass[gIdx] != Gauges[gIdx].TimeSeries.StartTime)
                {
                    originalWeight += weights[i];
                    zeroCount += 1;
                }
            }

            if (zeroCount == indexes.Length)
            {
                // no gauges are zero only; keep the same.
                return;
            }

            if (zeroCount == 0 || originalWeight == 0)
            {
                // all weights dropped. can't interpolate any gauge values to the target time period.
                indexes = Array.Empty<int>();
                weights = Array.Empty<double>();
                return;
            }

            int[] newIndexes = new int[zeroCount];
            double[] newWeights = new double[zeroCount];

            int idx2 = 0;
            for (int i = 0; i < indexes.Length; i++)
            {
                int gIdx = indexes[i];
                if (_gaugeCenterOfMass[gIdx] == Gauges[gIdx].TimeSeries.StartTime)
                {
                    continue;
                }

                newIndexes[idx2] = indexes[i];
                // Example: kept weights 0.3 and 0.2 sum to 0.5 and become 0.6 and 0.4.
                newWeights[idx2] = weights[i] / originalWeight;
                idx2++;
            }

            indexes = newIndexes;
            weights = newWeights;
        }
    }
}
