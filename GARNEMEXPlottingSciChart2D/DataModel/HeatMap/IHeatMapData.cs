/*
 * Extends 3D line data with heat map display settings: a color palette, optional cell text with
 * its format, color and font size, and a read-only flag for uniformity.
 */
using GARNEMEX.Plotting.Core.DataModel;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap
{
    public interface IHeatMapData : ILineData3D
    {
        ColorPalette ColorPalette { get; set; }
        bool ShowTextInCell { get; set; }
        string CellTextFormatting { get; set; }
        Color CellTextForeground { get; set; }
        float CellFontSize { get; set; }
        bool IsUniform { get; }
    }
}
