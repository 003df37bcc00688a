/*
 * Returns a plus shape. A horizontal segment and a vertical segment each extend half of size
 * either side of the center, separated by the break sentinel so they draw as two strokes.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class CrossPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var truncatedSize = size / 2.0;
            points.Add(new Point(center.X - truncatedSize, center.Y));
            points.Add(new Point(center.X + truncatedSize, center.Y));
            points.Add(BreakPoint());
            points.Add(new Point(center.X, center.Y - truncatedSize));
            points.Add(new Point(center.X, center.Y + truncatedSize));

            return points;
        }
    }
}
