/*
 * Adds a vertical and a horizontal line through the center to the base diamond outline, each
 * preceded by a break sentinel.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class FourTriangleQuadPointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            // Size is cast to int before halving, so size 7.9 gives 3, not 3.95.
            var intHalfSize = (int)size / 2;
            points.Add(BreakPoint());
            points.Add(new Point(center.X, center.Y - intHalfSize));
            points.Add(new Point(center.X, center.Y + intHalfSize));
            points.Add(BreakPoint());
            points.Add(new Point(center.X - intHalfSize, center.Y));
            points.Add(new Point(center.X + intHalfSize, center.Y));

            return points;
        }
    }
}
