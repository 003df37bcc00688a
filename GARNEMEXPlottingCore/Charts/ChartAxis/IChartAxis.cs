/*
 * One chart axis, which can be linked to another axis, named, and shown or hidden.
 */
using System.Windows;

namespace GARNEMEX.Plotting.Core.Charts.ChartAxis
{
    public interface IChartAxis
    {
        void BindTo(IChartAxis otherAxis);
        string GetAxisName();
        void SetVisibility(Visibility visibility);
    }
}
