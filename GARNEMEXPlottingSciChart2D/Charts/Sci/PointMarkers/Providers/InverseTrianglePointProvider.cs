/*
 * Lists each triangle edge as its own endpoint pair. The apex is at Y + size/2 and the base at Y −
 * size/2, which is the Y-mirror of the triangle provider.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class InverseTrianglePointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            var halfSize = size / 2;
            var bottomLeft = new Point(center.X - halfSize, center.Y - halfSize);
            var bottomRight = new Point(center.X + halfSize, center.Y - halfSize);
            var topCenter = new Point(center.X, center.Y + halfSize);

            return new List<Point> { bottomLeft, bottomRight, bottomRight, topCenter, topCenter, bottomLeft };
        }
    }
}
