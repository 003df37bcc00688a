/*
 * Returns a surface's X or Y axes as AxisBase instances, picking the collection by the Axis value.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;
using System.Collections.Generic;
using GARNEMEX.Plotting.Core;
using SciChart.Charting.Visuals;
using SciChart.Charting.Visuals.Axes;

static class SciChartAxisUtilities
{
    public static List<AxisBase> GetAxes(SciChartSurface surface, Axis axis)
    {
        List<AxisBase> axes = new List<AxisBase> ();
        foreach (IAxis? iaxis in GetAxisCollection(surface, axis))
        {
            // Entries that are not AxisBase, including null, are skipped rather than cast.
            if(iaxis is AxisBase)
            {
                axes.Add((AxisBase) iaxis);
            }
        }
        return axes;
    }

    static SciChart.Charting.Model.AxisCollection GetAxisCollection(SciChartSurface surface, Axis axis)
    {
        // Any value other than Axis.X selects the Y axes.
        if(axis == Axis.X)
        {
            return surface.XAxes;
        }
        else
        {
            return surface.YAxes;
        }
    }
}
