using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    public class VolumeInterpolationAccumulatedResampler : GaugedAccumulatedResampler
    {
        /// <summary>
        /// Indexes of all-zero gauges, found once at construction.
        /// </summary>
        private readonly HashSet<int> _dryGauges;

        public VolumeInterpolationAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator volumeInterpolator)
            : base(gauges, volumeInterpolator)
        {
            // in order to do volume preserving interpolation, we need to first simply interpolate the accumulated values to the
            // sampling point. Then, that value will be used to estimate the period for the target time period that matches the
            // total discharge.

            // we need to ignore volumes from gauges that have no discharge.
            _dryGauges = new HashSet<int>();
            for (int i = 0; i < GaugeCount; ++i)
            {
                if (Gauges[i].TimeSeries.Behavior.AllZero)
                {
                    _dryGauges.Add(i);
                }
            }
        }

        /// <summary>
        /// The total is the weighted sum of the neighbours' totals, where dry neighbours add 0 and
        /// so lower it. The shape comes from the nearest wet gauge among all gauges, not just the
        /// queried ones. It is scaled to that total: a total of 30 against a resampled 20 gives a
        /// factor of 1.5.
        /// </summary>
        public override RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            SpatialInterpolator.Query(pt, out int[] indexes, out double[] weights);
            if (indexes.Length == 0)
            {
                return NoDataTimeSeries();
            }

            // find the nearest neighbor that has flow.
            int wetIndex = NearestWetGauge(pt);
            if (wetIndex == -1)
            {
                // there are no wet gauges at all
                return NoDataTimeSeries();
            }

            double volumetricTotal = 0;
            for (int i = 0; i < indexes.Length; i++)
            {
                double w = weights[i];
                if (w == 0)
                {
                    continue;
                }

                volumetricTotal += Gauges[indexes[i]].TimeSeries.TotalAccumulated() * w;
            }

            // A zero blended total gives no data rather than an all-zero series.
            if (volumetricTotal == 0)
            {
                return NoDataTimeSeries();
            }

            // resample the nearest gauge with flow into the target time period.
            // then, scale all values by the ratio of the input interpolated depth to the gauge's resampled depth.
            PeriodAverageTimeSeries ts = Gauges[wetIndex].TimeSeries.ResampleToPeriodAverage(Times, TimeDenominator);
            double resampledWetDepth = ts.TotalAccumulated();
            if (resampledWetDepth == 0)
            {
                return NoDataTimeSeries();
            }
            double scanleFactor = volumetricTotal / resampledWetDepth;
            ts.Scale(scanleFactor);
            return ts;
        }

        /// <summary>
        /// Ties keep the lower index because the comparison is strict. Returns -1 when every gauge
        /// is dry.
        /// </summary>
        private int NearestWetGauge(Point queryPoint)
        {
            double minDist = double.MaxValue;
            int closestIdx = -1;

            for (int i = 0; i < GaugeCount; ++i)
            {
                // ignore gauges with zero timeries. they only have zero flows
                if (_dryGauges.Contains(i))
                {
                    continue;
                }

                Point gaugePt = Gauges[i].Location;
                double dist = gaugePt.DistanceTo(queryPoint);
                if (dist < minDist)
                {
                    minDist = dist;
                    closestIdx = i;
                }
            }

            return closestIdx;
        }
    }
}
