/*
 * Returns a closed square outline on whole units: the center coordinates and the half size are
 * truncated to int before the corners are computed.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class SquarePointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            // Example: size 9 and center (10.7, 4.2) give half 4 and corners from (6, 0) to (14,
            // 8).
            var truncatedSize = (int)size / 2;
            var points = new List<Point>();
            var bottomLeft = new Point((int)center.X - truncatedSize, (int)center.Y - truncatedSize);
            var bottomRight = new Point((int)center.X + truncatedSize, (int)center.Y - truncatedSize);
            var topRight = new Point((int)center.X + truncatedSize, (int)center.Y + truncatedSize);
            var topLeft = new Point((int)center.X - truncatedSize, (int)center.Y + truncatedSize);

            points.Add(bottomLeft);
            points.Add(bottomRight);
            points.Add(topRight);
            points.Add(topLeft);
            // Repeating the first corner closes the outline.
            points.Add(new Point(bottomLeft.X, bottomLeft.Y));

            return points;
        }
    }
}
