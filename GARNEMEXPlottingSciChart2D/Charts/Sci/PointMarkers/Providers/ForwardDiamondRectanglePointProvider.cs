/*
 * Extends the base diamond outline with one diagonal after a break sentinel, from (X − size/4, Y +
 * size/4) to (X + size/4, Y − size/4). This mirrors the backward variant's diagonal.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class ForwardDiamondRectanglePointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            var halfSize = size / 4;
            var topLeft = new Point(center.X - halfSize, center.Y + halfSize);
            var bottomRight = new Point(center.X + halfSize, center.Y - halfSize);

            points.Add(BreakPoint());
            points.Add(topLeft);
            points.Add(bottomRight);

            return points;
        }
    }
}
