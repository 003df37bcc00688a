using System;
using System.Collections.Generic;

using Utility.Units;

namespace Geospatial.PairedData
{
    public partial class CumulativeTimeSeries
    {
        private const double NO_DATA_VALUE = -9999d;

        /// <summary>
        /// The rate over the step that holds dt: the rise of the total across the step divided by
        /// the step length in rateTimeDenominator units. Times outside the series, or a missing
        /// total at either end of the step, give -9999.
        /// </summary>
        public double SampleRate(DateTime dt, Time rateTimeDenominator)
        {
            int idx = BinarySearchTime(dt.Ticks);
            if (idx < 0)
                idx = ~idx;
            // A time on the first point takes the first step.
            if (idx == 0)
                idx = 1;
            if (idx >= Count || dt.Ticks < _dtTicks[0])
                return NO_DATA_VALUE;

            double v0 = _values[idx - 1];
            double v1 = _values[idx];
            if (v0 == NO_DATA_VALUE || v1 == NO_DATA_VALUE)
                return NO_DATA_VALUE;
            return (v1 - v0) / rateTimeDenominator.FromTimespan(new TimeSpan(_dtTicks[idx] - _dtTicks[idx - 1]));
        }

        /// <summary>
        /// The spreads are those of the period-average rates of this series, in hours.
        /// </summary>
        public TimeSpan ComputeStandardDeviation() => ToPeriodAverage(Time.Hours).ComputeStandardDeviation();

        public void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev) =>
            ToPeriodAverage(Time.Hours).ComputeStandardDeviation(out leftStdDev, out rightStdDev);

        public PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes, Time rateTimeDenominator) =>
            ToPeriodAverage(rateTimeDenominator).ResampleToPeriodAverage(newTimes, rateTimeDenominator);
    }
}
