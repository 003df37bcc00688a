/*
 * After a break sentinel, appends a small diamond around the center to the base diamond outline.
 * The small diamond's radius is fixed at 1 and does not follow the size argument.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class DiamondWithCirclePointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            int radius = 1;

            points.Add(BreakPoint());
            // Five points, where the last repeats the first to close the loop.
            points.Add(new Point(center.X, center.Y - radius));
            points.Add(new Point(center.X - radius, center.Y));
            points.Add(new Point(center.X, center.Y + radius));
            points.Add(new Point(center.X + radius, center.Y));
            points.Add(new Point(center.X, center.Y - radius));

            return points;
        }
    }
}
