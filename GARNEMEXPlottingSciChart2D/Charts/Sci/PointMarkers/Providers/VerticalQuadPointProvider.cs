/*
 * Adds a vertical line through the center, half of size each way. A break sentinel separates it
 * from the base diamond outline; it is the counterpart of the horizontal quad.
 */
using System.Windows;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class VerticalQuadPointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            var halfSize = size / 2;
            // vertical center line
            points.Add(BreakPoint());
            points.Add(new Point(center.X, center.Y - halfSize));
            points.Add(new Point(center.X, center.Y + halfSize));

            return points;
        }
    }
}
