// Plain stand-in for the commercial chart renderer's drawing layer: the interfaces the project's point markers draw
// through, and a render surface that is an empty canvas (no rendering).
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace SciChart.Drawing.Common
{
    public interface IBrush2D : IDisposable { Color Color { get; } }

    public interface IPen2D : IDisposable { Color Color { get; } float StrokeThickness { get; } }

    public interface IRenderContext2D
    {
        IBrush2D CreateBrush(Color color);
        IPen2D CreatePen(Color color, bool antiAliasing, float strokeThickness);
        void DrawEllipse(IPen2D pen, IBrush2D brush, Point center, double width, double height);
        void DrawLines(IPen2D pen, IEnumerable<Point> points);
        void FillPolygon(IBrush2D brush, IEnumerable<Point> points);
    }

    public interface IRenderSurface
    {
        double ActualWidth { get; }
        double ActualHeight { get; }
        bool IsPointWithinBounds(Point point);
    }
}

namespace SciChart.Drawing.HighSpeedRasterizer
{
    using SciChart.Drawing.Common;

    /// <summary>The area a chart would draw its series on; here an empty canvas.</summary>
    public class HighSpeedRenderSurface : Canvas, IRenderSurface
    {
        public bool IsPointWithinBounds(Point point) =>
            point.X >= 0 && point.Y >= 0 && point.X <= ActualWidth && point.Y <= ActualHeight;
    }
}
