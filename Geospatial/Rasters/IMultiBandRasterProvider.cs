/*
 * Reads a multi-band blocked raster into a caller-supplied buffer, either by profile and block
 * index or as vertical blocks sized by VerticallyChunkedBlockSize.
 */
using System;

namespace Geospatial.Rasters {
    public interface IMultiBandRasterProvider<T> : IBlockedRasterDefinition , ISurface<T> where T:unmanaged, IEquatable<T> {
        int ProfileCount { get; }
        bool ReadBlock(int profileIndex, long blockIndex, Memory<T> block);
        BlockSize VerticallyChunkedBlockSize { get; }
        bool ReadVerticalBlock(int verticalBlockIndex, Memory<T> block);
    }
}
