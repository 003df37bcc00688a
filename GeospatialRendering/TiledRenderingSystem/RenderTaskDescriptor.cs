using Geospatial.Rasters;

namespace Geospatial.Rendering.TiledRenderingSystem;
// A description of the tile, rather than the tile itself.
// We use this if we don't have a tile, or a layer, but we are interacting with tiles.
// mouse location into tiles for instance.
internal readonly struct RenderTaskDescriptor : IEquatable<RenderTaskDescriptor>
{

    public readonly long GlobalRenderState;
    public readonly Pixel TileIndex;
    public readonly PyramidLevel PyramidLevel;
    public RenderTaskDescriptor(long state, PyramidLevel pyramidLevel, Pixel tIdx)
    {
        GlobalRenderState = state;
        PyramidLevel = pyramidLevel;
        TileIndex = tIdx;
    }
    public override int GetHashCode()
    {
        return HashCode.Combine(GlobalRenderState, TileIndex, PyramidLevel);
    }
    public override bool Equals(object? obj)
    {
        if (obj == null)
        {
            return false;
        }
        if (obj is RenderTaskDescriptor rt)
        {
            return Equals(rt);
        }
        return false;
    }
    /// <summary>
    /// Unlike RenderTask equality, the pyramid level takes part here, so the same tile index at two
    /// levels gives two distinct descriptors; GetHashCode combines the same three fields.
    /// </summary>
    public bool Equals(RenderTaskDescriptor rt)
    {
        return (rt.GlobalRenderState == GlobalRenderState) && (rt.TileIndex == TileIndex) && rt.PyramidLevel.Equals(PyramidLevel);
    }
}
