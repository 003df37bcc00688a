/*
 * Wraps an integer resampler as a DiscreteRasterRenderLayer for rendering.
 */
using Geospatial.Rasters;

namespace Geospatial.Rendering.Layers;

public static class RenderLayerExtensions
{
    public static DiscreteRasterRenderLayer AsRenderLayer(this IResample<int> res) => new DiscreteRasterRenderLayer(res);
}
