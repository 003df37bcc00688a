/*
 * A probability axis subclass whose only change is setting its default style key to its own type.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    internal class ProbabilityNumericNumericAxisForMvvm : ProbabilityNumericAxis
    {
        public ProbabilityNumericNumericAxisForMvvm()
        {
            DefaultStyleKey = typeof(Sci.ChartAxis.Probability.ProbabilityNumericNumericAxisForMvvm);
        }
    }
}
