using System;
using System.Linq;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// ITileProviderNew object, which can deliver blocks of raster values based on a given set of idx locations. This differes from
    /// IRasterSource<T> because it is random access.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface ITileProvider<T> : IRasterDefinition, ISurface<T> where T : struct
    {
        /// <summary>
        /// Gets the total count of tiles wholly contained within this data source
        /// </summary>
        /// <value>
        /// The total count of tiles.
        /// </value>
        int TileCount => TiledRasterDefinition.CellCount;

        /// <summary>
        /// Gets the size of any square tile in this data source.
        /// </summary>
        /// <value>
        /// The size of the tile.
        /// </value>
        int TileSize { get; }

        // note that it is up to the user to supply multithreaded function calls/responses.
        bool CanReadTilesInParallel => true;

        /// <summary>
        /// Gets the raster definition based on the tile count size, and the tile size. this represents a tiled representation so
        /// therefore will always be a squared
        /// </summary>
        /// <value>
        /// The tiled raster definition.
        /// </value>
        RasterDefinition TiledRasterDefinition { get; }

        /// <summary>
        /// Reads the tile from this data source. If the tile IsOutsideBounds requested it will ALWAYS return noDataValues.
        /// </summary>
        /// <param name="tileIdx">Index of the tile.</param>
        /// <param name="data">The data.</param>
        void ReadTile(Pixel tileIdx, ref T[] data)
        {
            int n = TileSize * TileSize;
            if (data == null || data.Length < n) data = new T[n];
            ReadBlock(tileIdx.To1D(TiledRasterDefinition.Cols), data.AsMemory(0, n));
        }

        /// <summary>
        /// Reads one tile (block) by its row-major index into block, TileSize * TileSize values.
        /// A provider implements either this or ReadTile; each is written in terms of the other.
        /// The default returns true once the tile is read.
        /// </summary>
        bool ReadBlock(long blockIndex, Memory<T> block)
        {
            T[] data = null;
            ReadTile(TiledRasterDefinition.CellIndex2D(blockIndex), ref data);
            data.AsSpan(0, block.Length).CopyTo(block.Span);
            return true;
        }

        /// <summary>
        /// Reads one tile by its row and column in TiledRasterDefinition.
        /// </summary>
        bool ReadBlock(Pixel tileIdx, Memory<T> block) => ReadBlock(tileIdx.To1D(TiledRasterDefinition.Cols), block);

        /// <summary>A tile is one square block of TileSize cells per side.</summary>
        BlockSize BlockSize => new BlockSize(TileSize, TileSize);
    }

    /// <summary>
    /// Tiles are written by tile index; GetTileRasterDefinition gives where a tile sits in the
    /// world grid.
    /// </summary>
    public interface ITileWriter<T> where T : struct
    {
        /// <summary>
        /// When false, callers must make WriteTile calls one at a time.
        /// </summary>
        bool CanWriteTilesInParallel { get; }
        RasterDefinition TiledRasterDefinition { get; }
        RasterDefinition WorldRasterDefinition { get; }
        /// <summary>
        /// A writer implements WriteTile or WriteBlock; each is written through the other.
        /// </summary>
        void WriteTile(Pixel tileIdx, T[] data) => WriteBlock(tileIdx.To1D(TiledRasterDefinition.Cols), data);
        RasterDefinition GetTileRasterDefinition(Pixel tileIdx);

        /// <summary>
        /// Cells per tile side: a tile cell's size over a world cell's size.
        /// </summary>
        int TileSize => (int)Math.Round(TiledRasterDefinition.CellSize / WorldRasterDefinition.CellSize);

        /// <summary>
        /// Null when the writer keeps no no-data value.
        /// </summary>
        T? NoDataValue => null;

        /// <summary>
        /// The area holding data; by default the whole world grid.
        /// </summary>
        Extent ValidExtent => WorldRasterDefinition.Extent;

        int TileCount => TiledRasterDefinition.CellCount;

        /// <summary>
        /// Writes one tile by its row-major index in TiledRasterDefinition.
        /// </summary>
        void WriteBlock(int blockIndex, Memory<T> block) => WriteTile(TiledRasterDefinition.CellIndex2D(blockIndex), block.ToArray());

        /// <summary>
        /// The world-grid cells of one tile, by its row-major index.
        /// </summary>
        RasterDefinition GetTileRaster(int blockIndex) => GetTileRasterDefinition(TiledRasterDefinition.CellIndex2D(blockIndex));
    }

    public interface IPyramidTileProvider<T> where T: struct
    {
        /// <summary>
        /// Tile sizes and definitions can differ between levels, so look up each level's own
        /// settings.
        /// </summary>
        ITileProvider<T>[] PyramidLevel { get; } // each tile provider may have different tiling, or raster, or datatype...
    }
}
