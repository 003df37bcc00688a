/*
 * Carries what is needed to construct a render task: a descriptor combining render state, pyramid
 * level and tile index, plus the tile's raster definition and its layers, all fixed at
 * construction.
 */
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using System.Diagnostics.CodeAnalysis;

namespace Geospatial.Rendering.TiledRenderingSystem;


public readonly struct RenderTaskConstructionDefinition
{
    /**************************************************************************/
    readonly internal RenderTaskDescriptor TaskDescriptor { get; }
    /**************************************************************************/
    public RasterDefinition TileDefinition { get; }
    /**************************************************************************/
    public IList<IRenderLayer> Layers { get; }
    /**************************************************************************/
    public RenderTaskConstructionDefinition(PyramidLevel pl, Pixel tileIndex, long renderState, 
        RasterDefinition tileDef, IList<IRenderLayer> layers)
    {
        // The descriptor's constructor takes render state first, then level, then tile index,
        // unlike this one.
        TaskDescriptor = new RenderTaskDescriptor(renderState, pl, tileIndex);
        TileDefinition = tileDef;
        Layers = layers;
    }
    /**************************************************************************/
}
