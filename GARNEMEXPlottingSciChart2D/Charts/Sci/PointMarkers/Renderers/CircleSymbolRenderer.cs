/*
 * Renders the circle symbol's bitmap as an ellipse that fills the bitmap, instead of using
 * provider points. On the chart, GetPoints still uses the provider's outline.
 */
using System.Windows;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers;
using System.Drawing;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;
class CircleSymbolRenderer : BaseSymbolRenderer
{
    public CircleSymbolRenderer(SymbolPointProvider provider) : base(provider) { }

    public override System.Drawing.Bitmap CreateBitmap(int width, int height, PointMarkerViewModel viewModel)
    {
        var bitmap = new System.Drawing.Bitmap(width, height);
        System.Drawing.Graphics context = Graphics.FromImage(bitmap);
        System.Drawing.Pen drawingPen = BuildDrawingPen(viewModel);
        System.Drawing.Brush drawingBrush = BuildDrawingBrush(viewModel);

        // Width and height are reduced by one so the ellipse's right and bottom edges stay inside
        // the bitmap. For a width of 10, the ellipse spans pixels 0 to 9.
        context.FillEllipse(drawingBrush, 0, 0, width - 1, height - 1);
        context.DrawEllipse(drawingPen, 0, 0, width - 1, height - 1);

        context.Dispose();
        return bitmap;
    }
}
