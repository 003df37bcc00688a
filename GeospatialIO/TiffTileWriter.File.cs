using System;
using Geospatial.Rasters;
using Geospatial.Vectors;
using TiffBinaryReader;

namespace Geospatial.IO
{
    /// <summary>
    /// One image (directory) of a TiffFileWriter, written and read back tile by tile, so that the
    /// overviews can be built from the levels already written.
    /// </summary>
    public partial class TiffTileWriter<T> : ITileReaderWriter<T>, ITileProvider<T>
    {
        private readonly TiffFileWriter _file;
        private readonly int _directory;

        public TiffTileWriter(TiffFileWriter file, int directory, RasterDefinition worldRaster, T? noDataValue) : this(null, worldRaster)
        {
            _file = file;
            _directory = directory;
            NoDataValue = noDataValue;
        }

        public T? NoDataValue { get; }

        public RasterDefinition RasterDefinition => WorldRasterDefinition;

        public Extent ValidExtent => WorldRasterDefinition.Extent;

        public BlockSize BlockSize => new BlockSize(TileSize, TileSize);

        int ITiledRasterDefinition.TileSize => TileSize;

        int ITileProvider<T>.TileSize => TileSize;

        /// <summary>
        /// A tile that was not written yet reads as no data, and false is returned.
        /// </summary>
        public bool ReadBlock(long blockIndex, Memory<T> block)
        {
            T[] data = null;
            if (!_file.TryReadTile(_directory, (int)blockIndex, ref data))
            {
                block.Span.Fill(NoDataValue.GetValueOrDefault());
                return false;
            }
            data.AsSpan(0, block.Length).CopyTo(block.Span);
            return true;
        }

        public void WriteBlock(int blockIndex, Memory<T> block) => _file.WriteTile(_directory, blockIndex, block.Span.Slice(0, TileSize * TileSize).ToArray());
    }
}
