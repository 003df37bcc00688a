/*
 * Yields an empty point list, so no lines are drawn. The converter uses it for None, Circle and
 * unknown types.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    internal class NoPointProvider : BaseSymbolPointProvider
    {
        public override IEnumerable<Point> GetPoints(double scale, Point center)
        {
            return new List<Point>();
        }
    }
}
