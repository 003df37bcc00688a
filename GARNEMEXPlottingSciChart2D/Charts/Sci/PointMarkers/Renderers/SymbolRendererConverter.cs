/*
 * Picks the renderer for a symbol type. Circle gets CircleSymbolRenderer and every other type gets
 * BaseSymbolRenderer, both wrapping the provider that SymbolPointProviderConverter returns.
 */
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Renderers
{
    public static class SymbolRendererConverter
    {
        public static SymbolRenderer ConvertFrom(SymbolType type)
        {
            SymbolPointProvider provider = SymbolPointProviderConverter.ConvertFrom(type);
            if (type == SymbolType.Circle)
            {
                return new CircleSymbolRenderer(provider);
            }

            return new BaseSymbolRenderer(provider);
        }
    }
}
