/*
 * Keeps a raster in memory as a 2-D grid of equally sized square tiles, each tile a flat buffer,
 * and reads and writes them by row-major tile index. Tiles that were never written stay empty;
 * reading one fills the caller's buffer with no-data and returns false. Writes copy the incoming
 * block into a new array before storing it.
 */
using System;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public class MemoryTileProvider<T> : ITileReaderWriter<T>
        where T : unmanaged, IEquatable<T>
    {
        public T? NoDataValue { get; }
        public int TileSize { get; private set; }
        public Memory<T>[,] Tiles { get; }
        /// <summary>
        /// Row-major: with 4 tile columns, index 9 maps to row 2, column 1.
        /// </summary>
        public Memory<T> Tile(int tIdx) => Tiles[tIdx / TiledRasterDefinition.Cols, tIdx % TiledRasterDefinition.Cols];
        public RasterDefinition TiledRasterDefinition { get; }
        public RasterDefinition RasterDefinition { get; }
        public Extent ValidExtent => RasterDefinition.Extent;
        public int TileCount => TiledRasterDefinition.CellCount;

        public BlockSize BlockSize => new(TileSize, TileSize);

        public bool CanWriteTilesInParallel => true;

        public bool FillMissingTilesWithNoData { get; set; } = true;

        public MemoryTileProvider(RasterDefinition worldRaster, int tileSize = 256, T? noDataValue = default)
        {
            RasterDefinition = worldRaster;
            TiledRasterDefinition = worldRaster.TiledRaster(tileSize);
            Tiles = new Memory<T>[TiledRasterDefinition.Rows, TiledRasterDefinition.Cols];
            TileSize = tileSize;
            NoDataValue = noDataValue;
        }

        /// <summary>
        /// Requires exactly TileSize*TileSize values and an in-range row and column; the array
        /// itself is stored, not copied.
        /// </summary>
        public void SetTileBuffer(int row, int col, T[] data)
        {
            if (data == null || data.Length != (TileSize * TileSize))
            {
                throw new ArgumentException("Tile/Data size mismatch");
            }

            if (!TiledRasterDefinition.InRange(row, col))
            {
                throw new ArgumentException("Tile index out of bounds");
            }

            Tiles[row, col] = data;
        }

        public void WriteBlock(int blockIndex, Memory<T> block)
        {
            // A fresh array keeps the stored tile independent of the caller's buffer. A block
            // longer than a tile makes CopyTo throw, and a shorter one leaves the tail at
            // default(T).
            var data = new T[TileSize * TileSize];
            block.CopyTo(data);
            SetTileBuffer(blockIndex / TiledRasterDefinition.Cols, blockIndex % TiledRasterDefinition.Cols, data);
        }

        public RasterDefinition GetTileRasterDefinition(Pixel tile) => TiledRasterDefinition.GetCellRasterDefinition(tile.Row, tile.Column, TileSize);

        public bool ReadBlock(long tileIndex, Memory<T> data)
        {
            // The buffer must be exactly one tile; the product is formed in long so a large
            // TileSize cannot overflow int.
            if (data.Length != (TileSize * (long)TileSize))
            {
                throw new ArgumentException();
            }

            var tileDex = TiledRasterDefinition.CellIndex2D(tileIndex);


            var tileMem = Tiles[tileDex.Row, tileDex.Column];

            if (tileMem.IsEmpty)
            {
                var span = data.Span;
                span.Fill(NoDataValue ?? default);
                return false;
            }
            else
            {
                tileMem.CopyTo(data);
                return true;
            }
        }
    }
}
