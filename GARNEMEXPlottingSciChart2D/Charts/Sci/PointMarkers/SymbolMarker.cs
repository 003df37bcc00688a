/*
 * SciChart point marker that draws, at every data point centre, the polygon groups its
 * SymbolRenderer produces. RenderToImage draws the same symbol into a GDI+ bitmap through the
 * renderer. It then turns the bitmap into a frozen WPF image by way of a PNG stream.
 */
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using GARNEMEX.CS.Collections;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;
using SciChart.Charting.Visuals.PointMarkers;
using SciChart.Drawing.Common;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers;

public class SymbolMarker : BasePointMarker
{
    protected PointMarkerViewModel ViewModel { get; }
    protected SymbolRenderer Renderer { get; }

    // THIS IS REQUIRED because of how the framework creates point markers
    public SymbolMarker() { }
    /// <summary>
    /// Draw and RenderToImage use the view model and renderer set here. The parameterless
    /// constructor leaves both null.
    /// </summary>
    public SymbolMarker(PointMarkerViewModel view,
        SymbolRenderer renderer)
    {
        ViewModel = view;
        Renderer = renderer;
    }

    public override void Draw(IRenderContext2D context, IEnumerable<Point> centers)
    {
        using IBrush2D brush = context.CreateBrush(Fill);
        using IPen2D pen = context.CreatePen(Stroke, true, (float)StrokeThickness);

        foreach (Point center in centers)
        {
            DrawInternal(context, center, brush, pen);
        }
    }

    protected virtual void DrawInternal(IRenderContext2D context, Point center, IBrush2D brush, IPen2D pen)
    {
        foreach (IEnumerable<Point> points in Renderer.GetPoints(ViewModel, center))
        {
            context.FillPolygon(brush, points);
            context.DrawLines(pen, points);
        }
    }

    public ImageSource RenderToImage(int width, int height)
    {
        System.Drawing.Bitmap bitmap = Renderer.CreateBitmap(width, height, ViewModel);
        var ret = new BitmapImage();
        using (var memory = new MemoryStream())
        {
            bitmap.Save(memory, System.Drawing.Imaging.ImageFormat.Png);
            memory.Position = 0;

            ret.BeginInit();
            ret.StreamSource = memory;
            // OnLoad makes EndInit read the whole stream, so disposing the MemoryStream afterwards
            // is fine. Freeze lets the image be used from other threads.
            ret.CacheOption = BitmapCacheOption.OnLoad;
            ret.EndInit();
            ret.Freeze();
        }

        return ret;
    }
}
