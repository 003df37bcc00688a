/*
 * Identifies a cached tile by pyramid level, tile position and global version, all set only
 * through the constructor.
 */
using Geospatial.Rasters;

namespace Geospatial.Rendering;

public struct CachedTileIndex
{
    public int PyramidLevel { get; private init; }
    public Pixel TileIndex { get; private init; }
    public int GlobalVersion { get; private init; }

    public CachedTileIndex(int pyramidLevel, Pixel tileIndex, int globalVersion)
    {
        PyramidLevel = pyramidLevel;
        TileIndex = tileIndex;
        GlobalVersion = globalVersion;
    }

    public override int GetHashCode()
    {
        // GlobalVersion is left out, so versions of one tile hash alike.
        return HashCode.Combine(PyramidLevel, TileIndex);
    }
}
