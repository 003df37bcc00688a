/*
 * Zooms the chart to fit all its data once, after the next render that follows a request.
 */
using System;
using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Utility;
using SciChart.Charting.Visuals;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers
{
    internal class ZoomToExtentsModifier : ChartModifierBase
    {
        public bool UpdateRequired { get; set; }

        public override void OnParentSurfaceRendered(SciChartRenderedMessage e)
        {
            base.OnParentSurfaceRendered(e);

            // The flag is cleared once the 500 ms animation starts, so each request triggers only
            // one zoom; setting the flag does not itself redraw the chart.
            if (UpdateRequired)
            {
                ParentSurface.AnimateZoomExtents(TimeSpan.FromMilliseconds(500));
                UpdateRequired = false;
            }
        }
    }
}
