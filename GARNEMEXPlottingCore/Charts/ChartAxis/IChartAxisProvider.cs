/*
 * Looks up a chart's axes for a dimension, either all of them or one by name.
 */
namespace GARNEMEX.Plotting.Core.Charts.ChartAxis
{
    public interface IChartAxisProvider
    {
        IEnumerable<IChartAxis> GetAxes(Axis axis);
        IChartAxis GetAxis(Axis axis, string axisName);
    }
}
