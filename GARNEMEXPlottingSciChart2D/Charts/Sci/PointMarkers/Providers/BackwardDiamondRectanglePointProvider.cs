/*
 * Extends the diamond outline from the base provider with one diagonal segment after a break
 * sentinel. The segment runs from center plus a quarter of size to center minus a quarter, on both
 * axes.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class BackwardDiamondRectanglePointProvider : AbstractDiamondPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = base.GetPoints(size, center) as List<Point>;

            var halfSize = size / 4;
            var bottomLeft = new Point(center.X - halfSize, center.Y - halfSize);
            var topRight = new Point(center.X + halfSize, center.Y + halfSize);

            points.Add(BreakPoint());
            points.Add(topRight);
            points.Add(bottomLeft);

            return points;
        }
    }
}
