/*
 * A rate series whose constructors all hand InterpolationMethod.Linear to RateTimeSeries, so
 * callers choose only the rate denominator and the data, never the interpolation.
 */
using System;
using System.Collections.Generic;

using Utility.Units;

namespace Geospatial.PairedData
{
    public class InstantaneousRateTimeSeries : RateTimeSeries
    {
        public InstantaneousRateTimeSeries(Time rateDenominator) : base(rateDenominator, InterpolationMethod.Linear)
        {
        }

        public InstantaneousRateTimeSeries(int capacity, Time rateDenominator) : base(capacity, rateDenominator, InterpolationMethod.Linear)
        {
        }

        /// <summary>
        /// The times and values go to the base unchanged, together with rateDenominator.
        /// </summary>
        public InstantaneousRateTimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values, Time rateDenominator) : base(times, values, rateDenominator, InterpolationMethod.Linear)
        {
        }
    }
}
