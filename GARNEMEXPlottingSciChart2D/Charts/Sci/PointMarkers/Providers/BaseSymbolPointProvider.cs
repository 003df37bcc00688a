/*
 * Sets the contract for the symbol providers: GetPoints returns marker vertices around a center,
 * and BreakPoint values split them into separate strokes.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    public abstract class BaseSymbolPointProvider : SymbolPointProvider
    {
        public abstract IEnumerable<Point> GetPoints(double scale, Point center);

        /// <summary>
        /// Each call returns an equal value that callers match with ==, so the value must stay
        /// fixed.
        /// </summary>
        public static Point BreakPoint()
        {
            return new Point(2.23196006432495E+14, 2.23196006432495E+14);
        }

        public virtual IEnumerable<Point> GetPointsForBmp(double scale, Point center)
        {
            return GetPoints(scale, center);
        }
    }
}
