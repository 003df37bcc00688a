/*
 * Single-band blocked raster source that fills a caller buffer for one block index.
 */
using System;

namespace Geospatial.Rasters {
    public interface IRasterProvider<T> : IBlockedRasterDefinition, ISurface<T> where T : unmanaged, IEquatable<T> {
        bool ReadBlock(long blockIndex, Memory<T> block);
    }
}
