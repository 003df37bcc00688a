using System;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A single-band tiled raster that can be read and written block by block (one block is one tile).
    /// </summary>
    public interface ITileReaderWriter<T> : IRasterProvider<T>, IRasterWriter<T>, ITiledRasterDefinition where T : unmanaged, IEquatable<T>
    {
        new BlockSize BlockSize { get; }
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
