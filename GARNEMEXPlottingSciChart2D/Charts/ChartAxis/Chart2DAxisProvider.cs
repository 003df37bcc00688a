/*
 * Gives the plotting layer access to a SciChart surface's axes. Each axis that
 * SciChartAxisUtilities finds for the requested direction is wrapped in a Chart2DAxis.
 */
using System.Collections.Generic;
using System.Linq;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.Charts.ChartAxis;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci;
using SciChart.Charting.Visuals;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ChartAxis;

public class Chart2DAxisProvider : IChartAxisProvider
{
    private readonly SciChartSurface _surface;

    public Chart2DAxisProvider(SciChartSurface surface)
    {
        _surface = surface;
    }

    public IEnumerable<IChartAxis> GetAxes(Axis axis)
    {
        var toReturn = new List<IChartAxis>();
        // Builds new wrappers on every call. Callers therefore get fresh Chart2DAxis objects
        // around the same underlying axes.
        foreach (var chartAxis in SciChartAxisUtilities.GetAxes(_surface, axis))
        {
            toReturn.Add(new Chart2DAxis(chartAxis));
        }

        return toReturn;
    }

    public IChartAxis GetAxis(Axis axis, string axisName)
    {
        // Returns the first axis whose Id equals axisName, or null when none matches.
        return GetAxes(axis)
               .FirstOrDefault(chartAxis => chartAxis.GetAxisName() == axisName);
    }
}
