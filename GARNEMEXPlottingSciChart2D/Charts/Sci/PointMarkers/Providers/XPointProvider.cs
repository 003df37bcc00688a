/*
 * Returns an X made of two diagonal segments through the center, separated by the break sentinel
 * so they draw as two strokes.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class XPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            // Each diagonal reaches 0.75 of half size on both axes, the same as the asterisk
            // diagonals; size 8 gives endpoints at center ± 3.
            var diagonalSize = (size / 2.0) * 0.75;

            // Diagonal 1 
            points.Add(new Point(center.X - diagonalSize, center.Y - diagonalSize));
            points.Add(new Point(center.X + diagonalSize, center.Y + diagonalSize));
            points.Add(BreakPoint());
            // Diagonal 2
            points.Add(new Point(center.X - diagonalSize, center.Y + diagonalSize));
            points.Add(new Point(center.X + diagonalSize, center.Y - diagonalSize));

            return points;
        }
    }
}
