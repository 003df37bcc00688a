/*
 * Returns one continuous closed stroke through the corners of a square of side size. It runs along
 * a diagonal, the edge at Y + size/2, the other diagonal, then back along the edge at Y − size/2,
 * which crosses itself into an hourglass outline.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class HourglassPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var halfSize = size / 2.0;

            var bottomLeft = new Point(center.X - halfSize, center.Y - halfSize);
            var topRight = new Point(center.X + halfSize, center.Y + halfSize);
            var topLeft = new Point(center.X - halfSize, center.Y + halfSize);
            var bottomRight = new Point(center.X + halfSize, center.Y - halfSize);

            points.Add(bottomLeft);
            points.Add(topRight);
            points.Add(topLeft);
            points.Add(bottomRight);
            points.Add(new Point(bottomLeft.X, bottomLeft.Y));

            return points;
        }
    }
}
