/*
 * Lets a float multi-band resampler be wrapped as a BandedRenderLayer.
 */
using Geospatial.Rasters;

namespace Geospatial.Rendering.Layers;

public static class IBandedRenderLayerExtensions
{
    public static BandedRenderLayer AsRenderLayer(this IMultiBandResampler<float> brl)
        => new BandedRenderLayer(brl);
}
