using System.Drawing.Imaging;
using Geospatial.Rasters;
using Geospatial.Rendering;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers;

/// <summary>
/// Wraps an IMultiBandResampler<byte> in an ImageRenderLayer for the purposes of rendering using
/// RenderLayer apis. 
/// </summary>
public static class ImageRenderLayerExtensions
{
    /// <summary>
    /// Lets a byte multi-band resampler be handled as an image layer, so it can be drawn through
    /// the same render calls as other layers.
    /// </summary>
    public static ImageRenderLayer AsRenderLayer(this IMultiBandResampler<byte> resample)
        => new ImageRenderLayer(resample);
}
