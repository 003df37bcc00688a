// Plain stand-in for the commercial chart renderer's start-up and helpers. It loads no native library and takes no
// licence: this stand-in draws nothing.
using System.Windows;
using System.Windows.Media;

namespace SciChart.Charting
{
    public static class SciChart2DInitializer
    {
        /// <summary>There is nothing to load or to license: the stand-in draws nothing.</summary>
        public static Task LoadLibrariesAndLicenseAsync(string license, string tempDirectory) => Task.CompletedTask;
    }
}

namespace SciChart.Charting2D.Interop
{
    public enum eAxisType { Linear, Logarithmic }

    /// <summary>A coordinate calculator of the native renderer; there is none here.</summary>
    public class CoordinateCalculator
    {
    }
}

namespace SciChart.Drawing.Utility
{
    public static class PointUtil
    {
        public static double Distance(Point a, Point b) => (a - b).Length;
    }

    public static class FrameworkElementExtensions
    {
        /// <summary>The element's bounds in the coordinates of <paramref name="relativeTo"/>.</summary>
        public static Rect GetBoundsRelativeTo(this FrameworkElement element, Visual relativeTo)
        {
            if (relativeTo == null || !element.IsDescendantOf(relativeTo))
                return new Rect(0, 0, element.ActualWidth, element.ActualHeight);
            return element.TransformToAncestor(relativeTo).TransformBounds(new Rect(0, 0, element.ActualWidth, element.ActualHeight));
        }
    }
}
