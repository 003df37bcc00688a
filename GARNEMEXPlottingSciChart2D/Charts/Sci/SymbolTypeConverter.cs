/*
 * Builds a new point marker for a series on each call. It wraps the line data in a view model and
 * picks the renderer from the symbol type. Circle gets a CircleSymbolMarker and every other type
 * gets a plain SymbolMarker.
 */
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using SciChart.Charting.Visuals.PointMarkers;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;

internal static class SymbolTypeConverter
{
    public static IPointMarker Convert(SymbolType symbol, SciLineData lineData)
    {
        PointMarkerViewModel pointMarkerViewModel = new PointMarkerViewModel(lineData);
        SymbolRenderer renderer = SymbolRendererConverter.ConvertFrom(symbol);
        if (symbol == SymbolType.Circle)
        {
            return new CircleSymbolMarker(pointMarkerViewModel, renderer);
        }

        return new SymbolMarker(pointMarkerViewModel, renderer);
    }
}
