/*
 * Lets code reapply a stored setting to a chart without knowing the chart's type.
 */
namespace GARNEMEX.Plotting.Core.Charts.Modifiers
{
    public interface IChartState
    {
        void Update(object chart);
    }
}
