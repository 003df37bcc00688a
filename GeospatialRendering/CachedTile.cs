/*
 * Reports a fixed size of 16 bytes for every cached tile.
 */
using Geospatial.Rasters;
using Utility.Arrays;
using Utility.Imaging;

namespace Geospatial.Rendering;

public class CachedTile
{
    public int SizeInBytes()
    {
        return 16;
    }
}
