/*
 * Extends a series for two-dimensional plots with X and Y forms of the axis names, types, flips,
 * formats, alignment, visibility and arrays. It adds drawing style: stroke dash, thickness and
 * color, fill color and pattern, symbol stroke, size and fill, antialiasing and a digital line
 * option.
 */
using System.Windows;
using System.Windows.Media;

namespace GARNEMEX.Plotting.Core.DataModel
{
    public interface ILineData2D : ILineData
    {
        bool AntiAliasing { get; set; }
        string XAxisName { get; set; }
        string YAxisName { get; set; }
        Type XType { get; }
        Type YType { get; }
        bool FlipXAxisValues { get; set; }
        bool FlipYAxisValues { get; set; }
        string XValueTableFormat { get; set; }
        string YValueTableFormat { get; set; }
        bool UseDigitalLine { get; set; }
        AxisAlignment XAxisAlignment { get; set; }
        AxisAlignment YAxisAlignment { get; set; }
        Visibility XAxisVisibility { get; set; }
        Visibility YAxisVisibility { get; set; }
        Array XArray { get; }
        Array YArray { get; }
        double[] StrokeDashArray { get; set; }
        double StrokeThickness { get; set; }
        Color StrokeColor { get; set; }
        Color FillColor { get; set; }
        FillPattern FillPattern { get; set; }
        double SymbolStrokeThickness { get; set; }
        Color SymbolStrokeColor { get; set; }
        double SymbolSize { get; set; }
        Color SymbolFillColor { get; set; }
    }
}
