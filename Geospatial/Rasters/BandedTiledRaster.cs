/*
 * Wraps a multi-band tile provider as a multi-band raster by narrowing it to one band on each call
 * and delegating to that band's rasterizer. Multi-band resampling and point sampling loop band by
 * band through the extension helpers. Range reads are not supported and throw
 * NotImplementedException.
 */
using Geospatial.Rasters;
using Geospatial.RasterProcessing;
using Geospatial.Vectors;
using System;
using System.Buffers;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class BandedTiledRaster<T> : IMultiBandRaster<T>
    where T : unmanaged, IEquatable<T>
{
    private readonly IMultiBandTileProvider<T> _tileProvider;

    public Extent ValidExtent => _tileProvider.RasterDefinition.Extent;
    public T? NoDataValue => _tileProvider.NoDataValue;
    public RasterDefinition RasterDefinition => _tileProvider.RasterDefinition;
    public RasterDefinition TiledRasterDefinition => _tileProvider.TiledRasterDefinition;
    /// <summary>
    /// Returns the same grid as RasterDefinition; its cell size sizes the cells of each tile's
    /// definition.
    /// </summary>
    public RasterDefinition WorldRasterDefinition => _tileProvider.RasterDefinition;
    public IMultiBandTileProvider<T> TileProvider => _tileProvider;
    public int ProfileCount => _tileProvider.ProfileCount;

    public BandedTiledRaster(IMultiBandTileProvider<T> tileProvider)
    {
        _tileProvider = tileProvider ?? throw new ArgumentNullException(nameof(tileProvider));
    }

    /// <summary>
    /// tileIdx is a cell of the tiled grid, where each cell covers one tile; that cell's extent at
    /// the world cell size gives the tile's own grid.
    /// </summary>
    public RasterDefinition GetTileRasterDefinition(Pixel tileIdx)
    {
        return new RasterDefinition(TiledRasterDefinition.CellExtent(tileIdx), WorldRasterDefinition.CellSize);
    }

    public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache cache = null)
    {
        // A fresh single-band view is taken on each call, so no per-band state is kept between
        // calls.
        var singleBand = _tileProvider.AsSingleProfileProviderRef(bandIndex);
        singleBand.AsRasterizer().Resample(args, outData);
    }

    public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        IMultiBandResamplerExtensions.Resample_NaiiveLoop(this, args, startBandIndex, bandCount, outData);
    }

    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> retn)
    {
        var singleBand = _tileProvider.AsSingleProfileProviderRef(bandIndex);
        singleBand.AsRasterizer().SamplePoints(points, retn);
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        IMultiBandResamplerExtensions.SamplePoints_NaiiveLoop(this, points, startBandIndex, bandCount, outData);
    }

    public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
    {
        throw new NotImplementedException();
    }
}
