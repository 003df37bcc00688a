/*
 * Yields a symbol's points for a given scale and center, with a separate point set for bitmap
 * drawing.
 */
using System.Collections.Generic;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    public interface SymbolPointProvider
    {
        IEnumerable<Point> GetPoints(double scale, Point center);

        IEnumerable<Point> GetPointsForBmp(double scale, Point center);
    }
}
