using System;
using System.Linq;

namespace Geospatial.PairedData
{
    public static class AccumulatedTimeSeriesExtensions
    {
        /// <summary>
        /// Totals the accumulated.
        /// </summary>
        /// <returns>The accumulated.</returns>
        /// <param name="ts">Ts.</param>
        public static double TotalAccumulated(this IAccumulatedTimeSeries ts)
        {
            return ts.AccumulatedValues.LastOrDefault();
        }

        /// <summary>
        /// Centers of mass.
        /// </summary>
        /// <returns>The of mass.</returns>
        /// <param name="ts">Ts.</param>
        public static DateTime CenterOfMass(this IAccumulatedTimeSeries ts)
        {
            var values = ts.AccumulatedValues;
            double startY = 0.0;
            double endY = values.Last();

            if(startY == endY)
            {
                return ts.StartTime;
            }
            else
            {
                double deltaY = endY - startY;
                double scaledDelta = deltaY / 2.0;
                return ts.TimeToAccumulate(scaledDelta, TimeQueryTiebreaker.First);
            }
        }

        /// <summary>
        /// Returns the time at which a ratio of the total accumulation is acheived.
        /// </summary>
        /// <returns>The to accumulate ratio.</returns>
        /// <param name="ts">Ts.</param>
        /// <param name="ratio">Ratio.</param>
        /// <param name="tiebreaker">Tiebreaker.</param>
        public static DateTime TimeToAccumulateRatio(this IAccumulatedTimeSeries ts, double ratio, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            if(ratio < 0 || ratio > 1)
            {
                throw new ArgumentOutOfRangeException("ratio");
            }

            var totalAccum = ts.AccumulatedValues.Last();
            return ts.TimeToAccumulate(totalAccum * ratio, tiebreaker);
        }
    }
}
