/*
 * Draws a symbol from the outline points of a SymbolPointProvider. It draws either into a GDI+
 * bitmap or as polygon groups for SciChart's render context. The provider may insert BreakPoint
 * markers into its point stream. SplitForWindows cuts the stream at each marker, and every
 * resulting group is filled and then outlined as its own polygon.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers;
using Point = System.Windows.Point;
using Color = System.Windows.Media.Color;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;
class BaseSymbolRenderer : SymbolRenderer
{
    protected SymbolPointProvider PointProvider { get; }

    public BaseSymbolRenderer(SymbolPointProvider provider)
    {
        PointProvider = provider;
    }

    public virtual System.Drawing.Bitmap CreateBitmap(int width, int height, PointMarkerViewModel viewModel)
    {
        var bitmap = new System.Drawing.Bitmap(width, height);
        Graphics context = Graphics.FromImage(bitmap);
        Pen drawingPen = BuildDrawingPen(viewModel);
        Brush drawingBrush = BuildDrawingBrush(viewModel);

        // The symbol size is the smaller bitmap side, centred in the bitmap. For example, a 20×10
        // bitmap gives size 10 centred at (10, 5).
        IEnumerable<System.Windows.Point> points = PointProvider.GetPointsForBmp(Math.Min(width, height), new System.Windows.Point(width / 2d, height / 2d));

        //This handles the case where the provider provides breaks for uniqueness.
        var pointsThatHaveBeenSplit = SplitForDrawing(points);
        foreach (List<System.Drawing.Point> lines in pointsThatHaveBeenSplit)
        {
            PointF[] drawTheseLines = ConvertPointsForDrawing(lines);
            // An empty group comes from a break at the start or end of the stream, or from two
            // breaks in a row. Skipping it avoids drawing nothing with an empty array.
            if (drawTheseLines.Length > 0)
            {
                // The fill comes first so that the outline is drawn on top of it.
                context.FillPolygon(drawingBrush, drawTheseLines);
                context.DrawLines(drawingPen, drawTheseLines);
            }
        }

        context.Dispose();
        return bitmap;
    }

    protected Brush BuildDrawingBrush(PointMarkerViewModel viewModel)
    {
        Color fill = viewModel.FillColor;
        // Converts the WPF colour to a GDI+ colour channel by channel, keeping alpha, so
        // translucent fills stay translucent in the bitmap.
        var drawingBrush = new SolidBrush(System.Drawing.Color.FromArgb(
            fill.A,
            fill.R,
            fill.G,
            fill.B));
        return drawingBrush;
    }

    protected System.Drawing.Pen BuildDrawingPen(PointMarkerViewModel viewModel)
    {
        Color stroke = viewModel.StrokeColor;
        var drawingPen = new System.Drawing.Pen(
            System.Drawing.Color.FromArgb(
                stroke.A,
                stroke.R,
                stroke.G,
                stroke.B),
            (float)viewModel.StrokeThickness);
        return drawingPen;
    }

    private PointF[] ConvertPointsForDrawing(List<System.Drawing.Point> lines)
    {
        var rendered = new List<PointF>();
        foreach (System.Drawing.Point point in lines)
        {
            rendered.Add(new PointF(point.X, point.Y));
        }
        return rendered.ToArray();
    }

    protected List<List<System.Drawing.Point>> SplitForDrawing(IEnumerable<System.Windows.Point> points)
    {
        IEnumerable<IEnumerable<Point>> split = SplitForWindows(points);
        var ret = new List<List<System.Drawing.Point>>();
        foreach (IEnumerable<Point> singleSplit in split)
        {
            var pointList = new List<System.Drawing.Point>();
            foreach (Point point in singleSplit)
            {
                // The int casts truncate toward zero. For example, (3.7, 5.2) becomes (3, 5).
                pointList.Add(new System.Drawing.Point((int)point.X, (int)point.Y));
            }
            ret.Add(pointList);
        }

        return ret;
    }

    protected IEnumerable<IEnumerable<System.Windows.Point>> SplitForWindows(IEnumerable<System.Windows.Point> points)
    {
        // The first list is created up front, so points before any break land in group 0. A stream
        // with n breaks yields n + 1 groups.
        var removeUniqueness = new List<List<System.Windows.Point>>();
        removeUniqueness.Add(new List<System.Windows.Point>());
        int iList = 0;
        foreach (Point point in points)
        {
            // Break markers are matched by value equality and are never added to a group.
            if (point == BaseSymbolPointProvider.BreakPoint())
            {
                iList++;
                removeUniqueness.Add(new List<System.Windows.Point>());
                continue;
            }

            removeUniqueness[iList].Add(point);
        }

        return removeUniqueness;
    }

    public IEnumerable<IEnumerable<System.Windows.Point>> GetPoints(PointMarkerViewModel viewModel, System.Windows.Point center)
    {
        // Unlike the bitmap path, this uses the view model's Size and keeps double coordinates.
        // The symbol's size on the chart therefore does not depend on any bitmap.
        var points = PointProvider.GetPoints(viewModel.Size, center);
        return SplitForWindows(points);
    }
}
