/*
 * A rate series whose constructors all hand InterpolationMethod.ApplyPointToPreviousSegment to
 * RateTimeSeries, the same method CumulativeTimeSeries.ToPeriodAverage uses for the rates it
 * builds.
 */
using System;
using System.Collections.Generic;

using Utility.Units;

namespace Geospatial.PairedData
{
    public class PeriodAverageTimeSeries : RateTimeSeries
    {
        public PeriodAverageTimeSeries(Time rateDenominator) : base(rateDenominator, InterpolationMethod.ApplyPointToPreviousSegment)
        {
        }

        public PeriodAverageTimeSeries(int capacity, Time rateDenominator) : base(capacity, rateDenominator, InterpolationMethod.ApplyPointToPreviousSegment)
        {
        }

        /// <summary>
        /// In ToPeriodAverage, index i holds the rate from times[i-1] to times[i], and index 0
        /// holds 0.
        /// </summary>
        public PeriodAverageTimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values, Time rateDenominator) : base(times, values, rateDenominator, InterpolationMethod.ApplyPointToPreviousSegment)
        {
        }
    }
}
