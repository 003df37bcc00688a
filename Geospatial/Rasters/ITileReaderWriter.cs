using System;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A single-band tiled raster that can be read and written block by block (one block is one tile).
    /// </summary>
    public interface ITileReaderWriter<T> : IRasterProvider<T>, IRasterWriter<T>, ITiledRasterDefinition, ITileWriter<T> where T : unmanaged, IEquatable<T>
    {
        new BlockSize BlockSize { get; }

        // Members that more than one base declares, named once here; each reads the base that
        // an implementation already gives.
        new bool CanWriteTilesInParallel => ((IRasterWriter<T>)this).CanWriteTilesInParallel;
        new RasterDefinition TiledRasterDefinition => ((ITiledRasterDefinition)this).TiledRasterDefinition;
        new int TileSize => ((ITiledRasterDefinition)this).TileSize;
        new T? NoDataValue => ((ISurface<T>)this).NoDataValue;
        new Vectors.Extent ValidExtent => ((ISurface<T>)this).ValidExtent;
        new void WriteBlock(int blockIndex, Memory<T> block) => ((IRasterWriter<T>)this).WriteBlock(blockIndex, block);
        new RasterDefinition GetTileRasterDefinition(Pixel tileIdx) => ((ITiledRasterDefinition)this).GetTileRasterDefinition(tileIdx);

        // The tile-writer view of a reader-writer: the world grid is its RasterDefinition, and
        // the rest comes from the reader-writer's own members.
        RasterDefinition ITileWriter<T>.WorldRasterDefinition => RasterDefinition;
        RasterDefinition ITileWriter<T>.GetTileRasterDefinition(Pixel tileIdx) => ((ITiledRasterDefinition)this).GetTileRasterDefinition(tileIdx);
        bool ITileWriter<T>.CanWriteTilesInParallel => ((IRasterWriter<T>)this).CanWriteTilesInParallel;
        RasterDefinition ITileWriter<T>.TiledRasterDefinition => ((ITiledRasterDefinition)this).TiledRasterDefinition;
        int ITileWriter<T>.TileSize => ((ITiledRasterDefinition)this).TileSize;
        T? ITileWriter<T>.NoDataValue => ((ISurface<T>)this).NoDataValue;
        Vectors.Extent ITileWriter<T>.ValidExtent => ((ISurface<T>)this).ValidExtent;
        void ITileWriter<T>.WriteBlock(int blockIndex, Memory<T> block) => ((IRasterWriter<T>)this).WriteBlock(blockIndex, block);
    }

    /// <summary>
    /// A multi-band raster provider read tile by tile.
    /// </summary>
    public interface IMultiBandTileProvider<T> : IMultiBandRasterProvider<T>, ITiledRasterDefinition where T : unmanaged, IEquatable<T>
    { }

    /// <summary>
    /// A multi-band tiled raster that can be read and written tile by tile, for each band.
    /// </summary>
    public interface IMultiBandTileReaderWriter<T> : IMultiBandTileProvider<T>, IMultiBandRasterWriter<T> where T : unmanaged, IEquatable<T>
    { }
}
