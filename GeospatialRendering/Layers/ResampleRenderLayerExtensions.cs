using Geospatial.Rasters;
using Geospatial.Rendering.Layers.Controls;
using Geospatial.Vectors;
using Utility.GuiProxy;

namespace Geospatial.Rendering.Layers;

/// <summary>
/// Wraps a IResample<float> layer for the purposes of rendering. 
/// </summary>
public static class ResampleRenderLayerExtensions
{
    /// <summary>
    /// Wraps a single float surface in a raster layer with its default symbology.
    /// </summary>
    public static RasterRenderLayer AsRenderLayer(this IResample<float> lyr)
        => new RasterRenderLayer(lyr);
}
