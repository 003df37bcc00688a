/*
 * Per-point marker fill and stroke colours, either of which may be null.
 */
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Palette
{
    public struct PointMarkerPaletteInfo
    {
        public Color? Fill { get; set; }
        public Color? Stroke { get; set; }
    }
}
