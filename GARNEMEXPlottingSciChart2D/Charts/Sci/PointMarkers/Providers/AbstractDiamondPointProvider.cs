using System.Collections.Generic;
using System.Windows;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    abstract class AbstractDiamondPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double size, Point center)
        {
            return BuildDiamond(size, center);
        }

        /// <summary>
        /// Corners are truncated to whole pixels; size 5 at (10, 10) gives top (10, 7), left (7,
        /// 10), bottom (10, 12) and right (12, 10).
        /// </summary>
        private List<Point> BuildDiamond(double size, Point center)
        {
            var remainder = new List<Point>();

            double half = size / 2.0;
            //Center at X, Top at Y
            remainder.Add(new Point((int)center.X, (int)(center.Y - half)));
            //Left at X, Center at Y
            remainder.Add(new Point((int)(center.X - half), (int)center.Y));
            //Center at X, Bottom at Y
            remainder.Add(new Point((int)center.X, (int)(center.Y + half)));
            //Right at X, Center at Y
            remainder.Add(new Point((int)(center.X + half), (int)center.Y));
            //Center at X, Top at Y - repeating is required for the "renderer"
            remainder.Add(new Point((int)center.X, (int)(center.Y - half)));

            return remainder;
        }
    }
}
