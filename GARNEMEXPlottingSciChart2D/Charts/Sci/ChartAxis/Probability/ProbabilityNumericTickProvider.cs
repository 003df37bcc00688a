/*
 * A tick provider that ignores the visible range and the delta it is given. It returns the array
 * passed at construction as the major ticks and an empty list as the minor ticks, so the axis
 * shows exactly those ticks at any zoom.
 */
using System.Collections.Generic;
using SciChart.Charting.Model;
using SciChart.Charting.Visuals.Axes;
using SciChart.Charting.Numerics.TickProviders;
using SciChart.Data.Model;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    internal class ProbabilityNumericTickProvider : NumericTickProvider
    {
        private readonly double[] _majorTicks;

        public ProbabilityNumericTickProvider(double[] majorTicks)
        {
            _majorTicks = majorTicks;
        }

        protected override IList<double> CalculateMajorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta)
        {
            // The constructor's array itself is returned, not a copy, so later changes to that
            // array show on the axis.
            return _majorTicks;
        }

        protected override IList<double> CalculateMinorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta,
            IList<double> majorTicks)
        {
            return new List<double>();
        }

        protected override IList<double> CalculateMinorTicks(IRange<double> tickRange, IAxisDelta<double> tickDelta)
        {
            return new List<double>();
        }
    }
}
