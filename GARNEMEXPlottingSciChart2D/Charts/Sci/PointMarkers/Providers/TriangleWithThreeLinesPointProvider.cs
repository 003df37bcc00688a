/*
 * Builds a triangle with its apex at the center and its base size/2 away in the −Y direction.
 * After that come three horizontal lines on the +Y side, each started after a break sentinel so
 * they draw as separate strokes.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class TriangleWithThreeLinesPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var halfSize = size / 2.0;
            var quarterSize = size / 4.0;
            var eigthSize = size / 8.0;

            // Both this and diamondCenter hold the center, so the triangle outline starts and ends
            // on the same point and closes.
            var diamondTopLeft = new Point(center.X, center.Y);
            var angleBottomLeft = new Point(center.X - halfSize, center.Y - halfSize);
            var angleBottomRight = new Point(center.X + halfSize, center.Y - halfSize);
            var diamondCenter = new Point(center.X, center.Y);

            // triangle
            points.Add(diamondTopLeft);
            points.Add(angleBottomLeft);
            points.Add(angleBottomRight);
            points.Add(diamondCenter);
            points.Add(BreakPoint());

            // horizontal top line
            points.Add(new Point(center.X - (halfSize - 1), center.Y + eigthSize));
            points.Add(new Point(center.X + (halfSize - 1), center.Y + eigthSize));
            points.Add(BreakPoint());

            // horizontal middle line
            points.Add(new Point(center.X - (halfSize - 2), center.Y + quarterSize));
            points.Add(new Point(center.X + (halfSize - 2), center.Y + quarterSize));
            points.Add(BreakPoint());

            // horizontal bottom line
            points.Add(new Point(center.X - (halfSize - 3), center.Y + halfSize));
            points.Add(new Point(center.X + (halfSize - 3), center.Y + halfSize));

            return points;
        }
    }
}
