/*
 * Draws a point marker as a circle, filled with the given brush and outlined with the given pen,
 * at the supplied center.
 */
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;
using SciChart.Core.Extensions;
using SciChart.Drawing.Common;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers
{
    internal class CircleSymbolMarker : SymbolMarker
    {
        public CircleSymbolMarker(PointMarkerViewModel view, SymbolRenderer renderer) : base (view, renderer) { }

        protected override void DrawInternal(IRenderContext2D context, Point center, IBrush2D brush, IPen2D pen)
        {
            // Passing ViewModel.Size as both width and height keeps the ellipse a true circle.
            context.DrawEllipse(pen, brush, center, ViewModel.Size, ViewModel.Size);
        }
    }
}
