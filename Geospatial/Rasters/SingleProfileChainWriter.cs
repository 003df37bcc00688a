/*
 * Presents one profile of a multi-band tile reader/writer as a single-band one. Every property is
 * forwarded unchanged, and block reads and writes go to the pinned profile.
 */
using System;

namespace Geospatial.Rasters
{
    internal class SingleProfileChainWriter<T> : ITileReaderWriter<T> where T : unmanaged, IEquatable<T>
    {
        private readonly IMultiBandTileReaderWriter<T> _writer;
        private readonly int _pinnedProfile;

        public BlockSize BlockSize => _writer.BlockSize;

        public int TileSize => _writer.TileSize;

        public RasterDefinition TiledRasterDefinition => _writer.TiledRasterDefinition;

        public bool CanWriteTilesInParallel => _writer.CanWriteTilesInParallel;

        public RasterDefinition RasterDefinition => _writer.RasterDefinition;

        public Vectors.Extent ValidExtent => _writer.ValidExtent;

        public T? NoDataValue => _writer.NoDataValue;

        public SingleProfileChainWriter(IMultiBandTileReaderWriter<T> writer, int pinnedProfile)
        {
            _writer = writer;
            _pinnedProfile = pinnedProfile;
        }

        /// <summary>
        /// The profile index is set at construction, so each instance reaches exactly one band;
        /// another profile needs another instance.
        /// </summary>
        public bool ReadBlock(long blockIndex, Memory<T> block) => _writer.ReadBlock(_pinnedProfile, blockIndex, block);

        public void WriteBlock(int blockIndex, Memory<T> block) => _writer.WriteBlock(_pinnedProfile, blockIndex, block);
    }
}
