/*
 * Returns a five-pointed star as one closed stroke. The points are visited in star order so each
 * line crosses the shape, and the first point is repeated at the end.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class StarPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var halfSize = size / 2.0;
            var thirdSize = size / 3.0;
            // For size 12 the tip is at Y − 6, the side points at X ± 6 and Y − 2, and the other
            // two at X ± 4 and Y + 6.
            var sixthSize = size / 6.0;

            var top = new Point(center.X, center.Y - halfSize);
            var right = new Point(center.X + thirdSize, center.Y + halfSize);
            var left = new Point(center.X - halfSize, center.Y - sixthSize);
            var bottom = new Point(center.X + halfSize, center.Y - sixthSize);
            var endValue = new Point(center.X - thirdSize, center.Y + halfSize);

            points.Add(top);
            points.Add(right);
            points.Add(left);
            points.Add(bottom);
            points.Add(endValue);
            points.Add(new Point(top.X, top.Y));

            return points;
        }
    }
}
