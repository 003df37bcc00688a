/*
 * Presents a resampler as a tile provider. Its valid extent is gridded at the given cell size and
 * split into square tiles, 256 cells per side by default. Each block read resamples the resampler
 * onto that tile's grid. Nothing is stored, so every ReadBlock recomputes its tile.
 */
using Geospatial.RasterProcessing;
using Geospatial.Vectors;
using System;
using System.Buffers;

namespace Geospatial.Rasters;
internal class VirtualTileProvider<T> : ITileProvider<T> where T : unmanaged, IEquatable<T>
{
    private readonly IResample<T> _resampler;

    public int TileSize { get; }
    public RasterDefinition TiledRasterDefinition { get; }
    public BlockSize BlockSize { get; }
    public RasterDefinition RasterDefinition { get; }

    public Extent ValidExtent => RasterDefinition.Extent;
    public T? NoDataValue => _resampler.NoDataValue;

    public VirtualTileProvider(IResample<T> resampler, double cellSize, int tileSize = 256)
    {
        _resampler = resampler;
        TileSize = tileSize;
        BlockSize = new BlockSize(TileSize, TileSize);
        RasterDefinition = new RasterDefinition(_resampler.ValidExtent, cellSize);
        // The tiled grid has one cell per tile, so its cell extents are the tile extents.
        TiledRasterDefinition = RasterDefinition.TiledRaster(TileSize);
    }
    /// <summary>
    /// Always reports success; block must hold TileSize * TileSize values, which is 65536 for the
    /// default size of 256.
    /// </summary>
    public bool ReadBlock(long blockIndex, Memory<T> block)
    {
        _resampler.Resample(new ResampleArgs(GetTileRasterDef(blockIndex)), block);
        return true;
    }
    private RasterDefinition GetTileRasterDef(long blockIndex)
    {
        // The tile's extent is divided into TileSize by TileSize cells.
        return new RasterDefinition(TiledRasterDefinition.CellExtent(blockIndex), TileSize, TileSize);
    }
}
