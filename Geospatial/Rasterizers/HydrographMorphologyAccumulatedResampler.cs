/*
 * Builds a rate series at a point from nearby accumulated gauges by splitting every gauge's record
 * into the same number of regions and matching times that sit at the same fraction of
 * corresponding regions. The constructors turn inflection times, or accumulation fractions
 * converted into times, into per-gauge boundary lists that begin at the series start and end at
 * the series end. SampleRateTimeSeries walks each region for each queried gauge and retimes that
 * gauge's samples against every other gauge. It sums the spatially weighted rates and moves each
 * output time by an average of the time offsets, weighted by temporal weight.
 * RebalanceWeightsForTemporal supplies those temporal weights, which leave out gauges whose series
 * is all zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    /// <summary>
    /// Resamples a set of gauge time series into a new domain, and performs phase shift corrections
    /// using user-provided inflection points. Inflection points need to be provided for all input gauges.
    /// </summary>
    public class HydrographMorphologyAccumulatedResampler : GaugedAccumulatedResampler
    {
        /// <summary>
        /// Gets a list of the input gauge inflection points, in the exact same structure as the input. Inflection points are linearly
        /// interpolated for every time step used in the resample.
        /// </summary>
        public List<List<DateTime>> MappedGaugeInflectionPoints { get; private set; }

        /// <summary>
        /// Boundaries per gauge, read from the first gauge's list; every list has this length, so a
        /// sample has this many regions minus one. With two user inflection points it is 4 (start,
        /// two points, end), giving 3 regions; with no gauges it is 0 and sampling adds nothing.
        /// </summary>
        public int InterpolationPointCount => MappedGaugeInflectionPoints?.FirstOrDefault()?.Count ?? 0;

        public HydrographMorphologyAccumulatedResampler(List<AccumulatedGauge> gauges, List<List<DateTime>> gaugeInflectionPoints, ISpatialInterpolator interpolator)
            : base(gauges, interpolator)
        {
            Initialize(gaugeInflectionPoints);
        }

        public HydrographMorphologyAccumulatedResampler(List<AccumulatedGauge> gauges, List<double> massInflectionFractions, ISpatialInterpolator interpolator)
            : base(gauges, interpolator)
        {
            Initialize(massInflectionFractions);
        }

        /// <summary>
        /// For every gauge, each fraction becomes the first time that gauge's accumulation reaches
        /// it, so all gauges get the same number of points in the same order. A null or empty list
        /// yields an empty outer list, which the overload below treats as no inflection points.
        /// </summary>
        private void Initialize(List<double> massInflectionFractions)
        {
            List<List<DateTime>> gaugeInflectionPoints = new List<List<DateTime>>();

            if (massInflectionFractions != null && massInflectionFractions.Count > 0)
            {
                // Sorting, which reorders the caller's list, keeps each gauge's boundaries in
                // ascending time order. An out-of-range fraction throws while the first gauge is
                // processed; with no gauges nothing is checked.
                massInflectionFractions.Sort();

                for (int gaugeIdx = 0; gaugeIdx < GaugeCount; gaugeIdx++)
                {
                    List<DateTime> rgnBoundaries = new List<DateTime>();
                    gaugeInflectionPoints.Add(rgnBoundaries);
                    foreach (double frac in massInflectionFractions)
                    {
                        if (frac < 0 || frac > 1)
                        {
                            throw new ArgumentOutOfRangeException("Mass Inflection Ratio can't be less than zero or greater than one.");
                        }

                        DateTime boundaryTime = Gauges[gaugeIdx].TimeSeries.TimeToAccumulateRatio(frac, TimeQueryTiebreaker.First);
                        rgnBoundaries.Add(boundaryTime);
                    }
                }
            }

            Initialize(gaugeInflectionPoints);
        }

        /// <summary>
        /// Each gauge's list becomes its start time, then the given points, then its end time. A
        /// null or empty input leaves only start and end, so sampling uses one region covering each
        /// gauge's whole record.
        /// </summary>
        private void Initialize(List<List<DateTime>> gaugeInflectionPoints)
        {
            MappedGaugeInflectionPoints = new List<List<DateTime>>(Gauges.Count);
            for (int gIdx = 0; gIdx < Gauges.Count; gIdx++)
            {
                List<DateTime> rgnBoundaries = new List<DateTime>();
                rgnBoundaries.Add(Gauges[gIdx].TimeSeries.StartTime);
                MappedGaugeInflectionPoints.Add(rgnBoundaries);
            }

            if (gaugeInflectionPoints != null && gaugeInflectionPoints.Count > 0)
            {
                // Regions are matched by position, so the outer count must equal the gauge count
                // and every inner list must match the first one's length; this keeps rgnIdx valid
                // for every gauge.
                if (gaugeInflectionPoints.Count != Gauges.Count)
                {
                    throw new ArgumentException("Input gauge inflection point list needs to map 1:1 with input gauges.");
                }

                int rgnCount = gaugeInflectionPoints.First().Count;
                for (int gIdx = 0; gIdx < gaugeInflectionPoints.Count; gIdx++)
                {
                    List<DateTime> rgnBoundaries = gaugeInflectionPoints[gIdx];
                    if (rgnCount != rgnBoundaries.Count)
                    {
                        throw new ArgumentException("Each gauge needs the same number of inflection points, so we can map them to eachother.");
                    }

                    MappedGaugeInflectionPoints[gIdx].AddRange(rgnBoundaries);
                }
            }

            for (int gIdx = 0; gIdx < Gauges.Count; gIdx++)
            {
                MappedGaugeInflectionPoints[gIdx].Add(Gauges[gIdx].TimeSeries.EndTime);
            }

            ValidExtent = SpatialInterpolator.ValidExtent;
        }

        /// <summary>
        /// For each region, collects time and rate pairs from every queried gauge whose series is
        /// not all zero. They are sorted by time and appended, skipping any that fall within
        /// TimeSpanFilterTolerance of the last kept time. With no neighbours, a no-data series is
        /// returned.
        /// </summary>
        public override RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            SpatialInterpolator.Query(pt, out int[] indexes, out double[] weights);
            if (indexes.Length == 0)
            {
                return NoDataTimeSeries();
            }

            // Temporal weights only set the time shift; rates are still scaled by the spatial
            // weights.
            RebalanceWeightsForTemporal(indexes, weights, out double[] temporalWeights);

            RateTimeSeries ts = new RateTimeSeries(TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);

            for (int rgnIdx = 0; rgnIdx < InterpolationPointCount - 1; rgnIdx++)
            {
                // Resample into each interpolation region.
                List<Tuple<DateTime, double>> finalValues = new List<Tuple<DateTime, double>>();
                for (int idxIdx = 0; idxIdx < indexes.Length; idxIdx++)
                {
                    int baseIdx = indexes[idxIdx];
                    double baseWeight = weights[idxIdx];

                    AccumulatedGauge gauge = Gauges[baseIdx];
                    if (gauge.TimeSeries.Behavior.AllZero)
                    {
                        continue;
                    }

                    DateTime baseRgnStart = MappedGaugeInflectionPoints[baseIdx][rgnIdx];
                    DateTime baseRgnEnd = MappedGaugeInflectionPoints[baseIdx][rgnIdx + 1];
                    // Zero when two boundaries coincide; the fraction below then falls back to 0.
                    double baseRgnHours = (baseRgnEnd - baseRgnStart).TotalHours;
                    // Builds one output point for a base time. It starts from the base gauge's
                    // rate times its spatial weight and adds each other gauge's rate at the same
                    // fraction of that gauge's own region. The point is placed at the base time
                    // moved by the offsets weighted by temporal weight.
                    void AddGaugeTime(DateTime baseTime, double baseRate)
                    {
                        // Example: base region 00:00 to 10:00 and a base time of 05:00 give 0.5.
                        double fracOfTimeUsed = baseRgnHours == 0 ? 0 : (baseTime - baseRgnStart).TotalHours / baseRgnHours;
                        double finalRateValue = baseRate * baseWeight;

                        // NOTE: we're dealing with a fractional timeshift rounded to the minute.
                        // Floating point error has an effect on this process, and because we have two gauge properties, one of
                        // which is a float/double, the other of which is a DateTime, we will get small differences in final results.
                        // don't try to precisely optimize this calculation. Excess work of calculation is inconsequential compared to a mis-matched
                        // GageResampler that should have matched an ATS originating from the same input time series.
                        double totalTimeShift = 0; // hours

                        for (int idx2 = 0; idx2 < indexes.Length; idx2++)
                        {
                            int upstreamIdx = indexes[idx2];
                            // No need to time shift from ourself.
                            if (upstreamIdx == baseIdx)
                            {
                                continue;
                            }

                            double upstreamWeight = weights[idx2];
                            double normalizedOverlap = temporalWeights[idx2];
                            // A gauge with zero temporal weight adds neither a time offset nor a
                            // rate. This covers all-zero gauges, and every gauge when rebalancing
                            // found no usable weight.
                            if (normalizedOverlap <= 0)
                            {
                                continue; // this gauge has no overlap in time with this gauge.
                            }

                            AccumulatedGauge upstreamGauge = Gauges[upstreamIdx];
                            DateTime upstreamRgnStart = MappedGaugeInflectionPoints[upstreamIdx][rgnIdx];
                            DateTime upstreamRgnEnd = MappedGaugeInflectionPoints[upstreamIdx][rgnIdx + 1];

                            DateTime retimedInTime = DateTime.MinValue;

                            // Exact 0 and 1 map straight onto the region boundaries, so no
                            // AddHours rounding applies there.
                            if (fracOfTimeUsed == 0)
                            {
                                retimedInTime = upstreamRgnStart;
                            }
                            else if (fracOfTimeUsed == 1)
                            {
                                retimedInTime = upstreamRgnEnd;
                            }
                            else
                            {
                                double offsetInHours = (upstreamRgnEnd - upstreamRgnStart).TotalHours * fracOfTimeUsed;
                                // Continuing the example, an upstream region of 02:00 to 06:00 at
                                // 0.5 gives 04:00. That is a -1 h offset, which at temporal weight
                                // 0.5 adds -0.5 h to the shift.
                                retimedInTime = upstreamRgnStart.AddHours(offsetInHours);
                            }

                            // we don't care about the magnitude, we will use the time shifted average
                            // we use the signed/difference version, because we need to keep negative/positive offsets relative to
                            // us for proper weighting.
                            totalTimeShift += (retimedInTime - baseTime).TotalHours * normalizedOverlap;

                            double upstreamInValue = upstreamGauge.TimeSeries.SampleRate(retimedInTime, TimeDenominator);
                            // Samples equal to -9999 are left out, and the other weights are not
                            // rescaled to make up for them.
                            if (upstreamInValue != -9999)
                            {
                                finalRateValue += upstreamInValue * upstreamWeight;
                            }
                        }

                        // record the final sum, and reference it by the base time that we used to calculate it.
                        finalValues.Add(new Tuple<DateTime, double>(baseTime.AddHours(totalTimeShift), finalRateValue));
                    }

                    // Region start and end are always emitted, so adjacent regions both produce
                    // their shared boundary; the tolerance filter below keeps only the first of
                    // them.
                    double baseRateAtRgnStart = gauge.TimeSeries.SampleRate(baseRgnStart, TimeDenominator);
                    double baseRateAtRgnEnd = gauge.TimeSeries.SampleRate(baseRgnEnd, TimeDenominator);
                    AddGaugeTime(baseRgnStart, baseRateAtRgnStart);
                    AddGaugeTime(baseRgnEnd, baseRateAtRgnEnd);

                    // These indices bound the gauge's own samples strictly inside the region: an
                    // exact match at the start steps one forward, and at the end one back. If no
                    // sample lies inside, p0 exceeds p1 and the loop does not run.
                    int p0_index = TimeSeriesResampleMethods.BinarySearchNextLargerIndex(gauge.TimeSeries.Times, baseRgnStart);
                    int p1_index = TimeSeriesResampleMethods.BinarySearchNextSmallerIndex(gauge.TimeSeries.Times, baseRgnEnd);

                    for (int timeIdx = p0_index; timeIdx <= p1_index; timeIdx++)
                    {
                        DateTime existingTime = gauge.TimeSeries.Times[timeIdx];
                        double existingRate = gauge.TimeSeries.Values[timeIdx];
                        AddGaugeTime(existingTime, existingRate);
                    }
                }

                // add the resampled values to the output output series.
                DateTime previouslyAddedTime = DateTime.MinValue;
                // The last kept time carries across regions, so points close to the previous
                // region's final point are filtered too; MinValue lets the very first point
                // through.
                if (ts.Times.Count > 0)
                {
                    previouslyAddedTime = ts.Times.Last();
                }

                // Shifted times from different base gauges interleave, so they must be sorted
                // before the spacing check.
                foreach (Tuple<DateTime, double> timeAndRate in finalValues.OrderBy(t => t.Item1))
                {
                    DateTime dt = timeAndRate.Item1;
                    if (dt - previouslyAddedTime < TimeSpanFilterTolerance)
                    {
                        continue;
                    }

                    ts.Add(timeAndRate.Item1, timeAndRate.Item2);
                    previouslyAddedTime = dt;
                }
            }

            return ts;
        }

        /// <summary>
        /// Rescales the weights of gauges whose series is not all zero so they sum to 1. When every
        /// queried gauge qualifies, the input array itself is returned; when none qualify or their
        /// weights sum to zero, every weight is 0. Example: weights 0.6 and 0.4, with the second
        /// gauge all zero, become 1.0 and 0.
        /// </summary>
        private void RebalanceWeightsForTemporal(int[] indexes, double[] weights, out double[] newWeights)
        {
            double originalWeight = 0;
            // Counts the queried gauges whose series is not all zero.
            int zeroCount = 0;
            for (int idx = 0; idx < indexes.Length; idx++)
            {
                int gIdx = indexes[idx];
                AccumulatedGauge gauge = Gauges[gIdx];
                if (!gauge.TimeSeries.Behavior.AllZero)
                {
                    originalWeight += weights[idx];
                    zeroCount += 1;
                }
            }

            if (zeroCount == indexes.Length)
            {
                newWeights = weights;
                return;
            }

            if (zeroCount == 0 || originalWeight == 0)
            {
                newWeights = new double[indexes.Length];
                return;
            }

            newWeights = new double[indexes.Length];
            for (int idx = 0; idx < indexes.Length; idx++)
            {
                int gIdx = indexes[idx];
                AccumulatedGauge gauge = Gauges[gIdx];
                if (!gauge.TimeSeries.Behavior.AllZero)
                {
                    newWeights[idx] = weights[idx] / originalWeight;
                }
            }
        }
    }
}
