/*
 * Exposes a line series' symbol settings to the marker renderers. Each property reads the wrapped
 * SciLineData when accessed, so later changes to the model are picked up.
 */
using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers;
public class PointMarkerViewModel
{
    private SciLineData _model;
    public double Size => _model.SymbolSize;

    public Color FillColor => _model.SymbolFillColor;

    public Color StrokeColor => _model.SymbolStrokeColor;

    public double StrokeThickness => _model.SymbolStrokeThickness;

    public Brush FillBrush => _model.SymbolFillBrush;

    public PointMarkerViewModel(SciLineData lineData)
    {
        _model = lineData;
    }
}
