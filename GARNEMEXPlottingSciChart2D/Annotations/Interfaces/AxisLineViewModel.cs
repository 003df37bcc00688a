/*
 * Empty view-model class that declares no members and holds no state.
 */
using SciChart.Charting.Visuals.Axes;

namespace GARNEMEX.Plotting.SciChart2D.Annotations.Interfaces
{
    public class AxisLineViewModel
    {
    }
}
