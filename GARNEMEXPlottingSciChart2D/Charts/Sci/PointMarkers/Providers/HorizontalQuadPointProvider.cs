/*
 * Adds a horizontal line through the center, half of size on each side. A break sentinel separates
 * it from the base diamond outline.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class HorizontalQuadPointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            var halfSize = size / 2;
            // horizontal center line
            points.Add(BreakPoint());
            points.Add(new Point(center.X - halfSize, center.Y));
            points.Add(new Point(center.X + halfSize, center.Y));

            return points;
        }
    }
}
