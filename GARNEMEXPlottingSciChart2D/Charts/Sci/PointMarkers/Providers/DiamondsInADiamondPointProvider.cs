/*
 * Adds two crossing diagonal segments to the base diamond outline. Each starts after a break
 * sentinel and reaches a quarter of size from the center on both axes.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class DiamondsInADiamondPointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            // With size 8 the diagonals run from center − 2 to center + 2.
            var smallSize = size / 4;

            points.Add(BreakPoint());
            points.Add(new Point(center.X - smallSize, center.Y - smallSize));
            points.Add(new Point(center.X + smallSize, center.Y + smallSize));
            points.Add(BreakPoint());
            points.Add(new Point(center.X - smallSize, center.Y + smallSize));
            points.Add(new Point(center.X + smallSize, center.Y - smallSize));

            return points;
        }
    }
}
