/*
 * Widens axis visible ranges on the next render after UpdateRequired is set, then clears the flag,
 * so each request leads to one adjustment.
 */
using System;

using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Model;
using SciChart.Charting.Utility;
using SciChart.Charting.Visuals.Axes;
using SciChart.Data.Model;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;

internal class GrowToExtentsModifier : ChartModifierBase
{
    public bool UpdateRequired { get; set; }

    public override void OnParentSurfaceRendered(SciChartRenderedMessage e)
    {
        base.OnParentSurfaceRendered(e);

        if (UpdateRequired)
        {
            GrowToExtents(ParentSurface.XAxes);
            GrowToExtents(ParentSurface.YAxes);
            UpdateRequired = false;
        }
    }

    /// <summary>
    /// Each axis's range grows to cover its data range plus GrowBy padding and never shrinks. The
    /// padding is scaled by the current visible span. Example: visible 0–10, data −2–15 and GrowBy
    /// 0.1/0.1 give padding 1, so the new range is −3–16.
    /// </summary>
    private void GrowToExtents(AxisCollection axes)
    {
        foreach (var axis in axes)
        {
            if (axis.VisibleRange != null && axis.DataRange != null)
            {
                var newVisibleRange = axis.VisibleRange.Clone() as IRange;
                var currentVisibleRange = axis.VisibleRange.AsDoubleRange();
                var dataVisibleRange = axis.DataRange.AsDoubleRange();

                var growBy = axis.GrowBy;
                var minGrowBy = growBy.Min * currentVisibleRange.Diff;
                var maxGrowBy = growBy.Max * currentVisibleRange.Diff;

                var minVisibleRange = Math.Min(currentVisibleRange.Min, dataVisibleRange.Min - minGrowBy);
                var maxVisibleRange = Math.Max(currentVisibleRange.Max, dataVisibleRange.Max + maxGrowBy);

                // The range is updated only when an edge moved; the zero TimeSpan applies it
                // immediately.
                if (minVisibleRange != currentVisibleRange.AsDoubleRange().Min || maxVisibleRange != currentVisibleRange.AsDoubleRange().Max)
                {
                    newVisibleRange.SetMinMax(minVisibleRange, maxVisibleRange);

                    axis.AnimateVisibleRangeTo(newVisibleRange, new TimeSpan(), null);
                }
            }
        }
    }
}
