/*
 * Returns four line segments through the center: horizontal, one diagonal, vertical, then the
 * other diagonal. A break sentinel separates each endpoint pair from the next so they draw as
 * separate strokes.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class AsteriskPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var truncatedSize = size / 2.0;
            // The diagonals use 0.75 of the half size on each axis, so their ends stay inside the
            // straight arms. With size 8 the arms reach ±4 and the diagonals ±3.
            var diagonalSize = truncatedSize * 0.75;

            // Horizontal Line
            points.Add(new Point(center.X - truncatedSize, center.Y));
            points.Add(new Point(center.X + truncatedSize, center.Y));
            points.Add(BreakPoint());
            // Diagonal 1 
            points.Add(new Point(center.X - diagonalSize, center.Y - diagonalSize));
            points.Add(new Point(center.X + diagonalSize, center.Y + diagonalSize));
            points.Add(BreakPoint());
            // Vertical Line
            points.Add(new Point(center.X, center.Y - truncatedSize));
            points.Add(new Point(center.X, center.Y + truncatedSize));
            points.Add(BreakPoint());
            // Diagonal 2
            points.Add(new Point(center.X - diagonalSize, center.Y + diagonalSize));
            points.Add(new Point(center.X + diagonalSize, center.Y - diagonalSize));
            return points;
        }
    }
}
