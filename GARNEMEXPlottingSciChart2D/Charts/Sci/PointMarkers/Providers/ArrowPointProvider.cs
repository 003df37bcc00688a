/*
 * Builds an upward arrow marker: a closed arrowhead outline, then, after a break sentinel, a shaft
 * from the head's inner notch to the tip. GetPoints draws the shape from center.Y to center.Y +
 * size. The bitmap variant takes the base bitmap points, which default to GetPoints, and moves
 * every non-sentinel point back by the integer half of size.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class ArrowPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var points = new List<Point>();

            var totalSize = size;
            var arrowHeadSize = totalSize / 2.0;
            var arrowLineSize = arrowHeadSize / 2.0;
            var arrowFootCenter = center;
            var arrowLeftCorner = new Point(center.X - arrowLineSize, center.Y + arrowHeadSize);
            var arrowHeadCenter = new Point(center.X, center.Y + arrowLineSize);
            var arrowRightCorner = new Point(center.X + arrowLineSize, center.Y + arrowHeadSize);
            var arrowTopCenter = new Point(center.X, center.Y + totalSize);

            points.Add(arrowFootCenter);
            points.Add(arrowLeftCorner);
            points.Add(arrowHeadCenter);
            points.Add(arrowRightCorner);
            points.Add(new Point(arrowFootCenter.X, arrowFootCenter.Y));
            points.Add(BreakPoint());
            points.Add(new Point(arrowHeadCenter.X, arrowHeadCenter.Y));
            points.Add(arrowTopCenter);

            return points;
        }

        public override IEnumerable<Point> GetPointsForBmp(double size, Point center)
        {
            var points = base.GetPointsForBmp(size, center);

            var newPoints = new List<Point>();
            // For even sizes this centres the shape: with size 8, a span of Y to Y + 8 becomes Y −
            // 4 to Y + 4.
            int totalSizeHalf = (int)size / 2;
            foreach (var point in points)
            {
                // Sentinels are copied through unshifted, because a shifted one would no longer
                // equal BreakPoint() and would not split strokes.
                if (point == BreakPoint())
                {
                    newPoints.Add(BreakPoint());
                }
                else
                {
                    newPoints.Add(new Point(point.X, point.Y - totalSizeHalf));
                }
            }

            return newPoints;
        }
    }
}
