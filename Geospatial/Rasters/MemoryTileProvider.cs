using Geospatial.Vectors;
using System;
using Utility.Memory;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Tiles are separate square arrays in a grid addressed by tile row and column. Cells that were
    /// never set stay null.
    /// </summary>
    public class MemoryTileProvider : ITileProvider<float>
    {
        private float[,][] _tiles;
        private readonly float[] _noDataTile;
        private readonly BufferPool<float> _extendedTileBuffers;

        /// <summary>
        /// Fixed nodata value. It matches the fill of the nodata tile built in the constructor.
        /// </summary>
        public float? NoDataValue => -9999f;

        /// <summary>
        /// Real value tile size (not extended)
        /// </summary>
        public int TileSize { get; private set; }

        public float[,][] Tiles => _tiles;
        public bool CanReadTilesInParallel => true;
        public RasterDefinition TiledRasterDefinition { get; }
        public RasterDefinition RasterDefinition { get; }
        public Extent ValidExtent => RasterDefinition.Extent;
        public int TileCount => TiledRasterDefinition.CellCount;

        public MemoryTileProvider(RasterDefinition worldRaster, RasterDefinition tileRaster, int tileSize = 256)
        {
            this.RasterDefinition = worldRaster;
            this.TiledRasterDefinition = tileRaster;

            this._tiles = new float[this.TiledRasterDefinition.Rows, this.TiledRasterDefinition.Cols][];

            TileSize = tileSize;
            // Pooled buffers are two cells wider and taller than a tile, which leaves room for a
            // one-cell border. For example, the default 256 gives 258 * 258.
            _extendedTileBuffers = new BufferPool<float>((TileSize + 2) * (TileSize + 2));

            _noDataTile = null;
            Utility.Buffers.ArraySetAll(ref _noDataTile, -9999f, TileSize * TileSize);
        }

        public void SetTile(int row, int col, float[] data)
        {
            // Each tile must hold exactly TileSize * TileSize values. The array is stored by
            // reference, not copied.
            if (data == null || data.Length != TileSize * TileSize)
                throw new ArgumentException("Tile/Data size mismatch");
            if (!TiledRasterDefinition.InRange(row, col))
                throw new ArgumentException("Tile index out of bounds");

            _tiles[row, col] = data;
        }

        #region Reads

        /// <summary>
        /// Read a rectangular section of the raster.
        /// </summary>
        /// <param name="pr">Region of the tiled raster to read</param>
        /// <param name="data">The data, indexed first by row, then column</param>
        public void ReadRange(PixelRange pr, ref float[] data) { }

        /// <summary>
        /// Read a tile from the raster.
        /// </summary>
        /// <param name="tileIdx">Tile index to read</param>
        /// <param name="data">Receives the tiled data</param>
        public void ReadTile(Pixel tileIdx, ref float[] data)
        {
            Utility.Buffers.EnsureArraySize(ref data, TileSize * TileSize);
            // BlockCopy counts bytes, so the float count is multiplied by 4.
            System.Buffer.BlockCopy(_tiles[tileIdx.Row, tileIdx.Column] ?? _noDataTile, 0, data, 0, data.Length * 4);
        }

        public RasterDefinition GetTileRasterDefinition(Pixel tile)
        {
            return TiledRasterDefinition.GetCellRasterDefinition((int)tile.Row, (int)tile.Column, TileSize);
        }
        #endregion Reads
    }
}
