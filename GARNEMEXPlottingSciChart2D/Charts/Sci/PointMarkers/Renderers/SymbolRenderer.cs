/*
 * Renders a point-marker symbol either as a GDI+ Bitmap of a given size or as groups of points
 * around a center. The Point alias picks the WPF Point over the System.Drawing one.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows;
using Point = System.Windows.Point;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers
{
    public interface SymbolRenderer
    {
        Bitmap CreateBitmap(int width, int height, PointMarkerViewModel viewModel);

        IEnumerable<IEnumerable<Point>> GetPoints(PointMarkerViewModel viewModel, Point center);
    }
}
