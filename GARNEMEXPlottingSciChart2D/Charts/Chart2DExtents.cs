using System.Windows;
using System.Windows.Media;
using SciChart.Charting.Visuals;

namespace GARNEMEX.Plotting.SciChart2D.Charts;
/// <summary>
/// Handles obtaining the size of the Plot area of a SciChart Surface
/// </summary>
public class Chart2DExtents
{
    private Chart2D Chart { get; set; }

    internal Chart2DExtents(Chart2D chart)
    {
        Chart = chart;
    }

    /// <summary>
    /// Uses the size of the modifier surface, and transforms it to the screen coordinates to return a rect,
    /// indicating where the actual plotting area is.
    /// </summary>
    /// <returns>Rect - the plot areas size, in screen coordinates</returns>
    public Rect GetPlotRectangle()
    {
        SciChartSurface surface = Chart.Surface;
        double adjustedHeight = surface.ModifierSurface.ActualHeight;
        double adjustedWidth = surface.ModifierSurface.ActualWidth;
        // ActualWidth and ActualHeight give only the size, so the modifier surface's top-left
        // corner is mapped into the chart's coordinates to place the rectangle. This throws if the
        // modifier surface is not a descendant of the chart.
        Point origin = ((Visual)((surface.ModifierSurface) as System.Windows.Controls.Control)).TransformToAncestor(Chart)
            .Transform(new Point(0, 0));
        // For example, a 400 by 300 modifier surface whose corner sits at (60, 10) gives Rect(60,
        // 10, 400, 300).
        return new Rect(origin.X, origin.Y, adjustedWidth, adjustedHeight);
    }

}
