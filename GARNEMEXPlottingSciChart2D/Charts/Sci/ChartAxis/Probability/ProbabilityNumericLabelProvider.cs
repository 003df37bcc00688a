/*
 * A label provider with no changes of its own, so labels format as in SciChart's numeric base
 * class.
 */
using NumericLabelProvider = SciChart.Charting.Visuals.Axes.LabelProviders.NumericLabelProvider;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    internal class ProbabilityNumericLabelProvider : NumericLabelProvider
    {
        public ProbabilityNumericLabelProvider() : base()
        {
        }
    }
}
