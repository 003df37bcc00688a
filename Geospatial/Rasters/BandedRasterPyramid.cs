/*
 * Presents a multi-band tile provider with several pyramid levels as one multi-band raster, taking
 * its grid and no-data value from the base level. A single-band resample narrows the provider to
 * one profile. By default that profile's rasterizer chooses the level. When
 * FallbackToLowerResOnReadFailure is set, the best level for the target cell size is chosen here
 * and tiles are resampled one by one through RasterOperations.ProcessTiles_FallbackToLowerRes.
 * Multi-band calls loop over single-band calls, and GetRange always reads level 0. A banded
 * rasterizer is built for each level in the constructor and returned by GetPyramidLevel.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.Rasters;


internal class BandedRasterPyramid<T> : IMultiBandRaster<T>, IPyramidLevel
    where T : unmanaged, IEquatable<T>
{
    private readonly IMultiBandPyramidTileProvider<T> _datasource;
    /// <summary>
    /// One rasterizer per pyramid level, in the provider's level order, built without taking
    /// ownership of the level's data source.
    /// </summary>
    private readonly List<IMultiBandRaster<T>> _rasterizers;
    public RasterDefinition RasterDefinition => _datasource.BasePyramidLevel.RasterDefinition;
    public Extent ValidExtent => RasterDefinition.Extent;
    public T? NoDataValue => _datasource.BasePyramidLevel.NoDataValue;

    public int PyramidCount => _datasource.PyramidLevel.Length;
    public bool FallbackToLowerResOnReadFailure { get; set; } = false;
    /// <summary>
    /// 1 leaves the rasterizer's own level choice untouched; any other value is pushed to it before
    /// resampling.
    /// </summary>
    public float PyramidSelectionRatio { get; set; } = 1;

    public IMultiBandPyramidTileProvider<T> TileProvider => _datasource;

    public int ProfileCount => _datasource.ProfileCount;

    public BandedRasterPyramid(IMultiBandPyramidTileProvider<T> source)
    {
        if (source == null)
            throw new ArgumentNullException(nameof(source));
        // At least one level is required because the grid and no-data properties read the base
        // level.
        if (source.PyramidLevel.Length == 0)
            throw new ArgumentException("source has no pyramid levels.");
        _datasource = source;
        _rasterizers = _datasource.PyramidLevel.Select(pl => pl.AsBandedRasterizer(ownsDataSource: false)).ToList();
    }


    public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache cache = null)
    {
        var dataSource = _datasource.AsSingleProfile(bandIndex);
        args.EnsureBuffer(outData, NoDataValue);
        // Tile callbacks resample with this clone, while cancellation is checked on the original
        // args.
        var argsClone = args.CloneWithoutBufferClear();
        if (args.Reporter.CancelRequested)
            return;

        if (FallbackToLowerResOnReadFailure)
        {
            var pyramidLevels = dataSource.PyramidLevel;
            // The level is chosen from the target grid's cell size scaled by
            // PyramidSelectionRatio.
            var pl = RasterPyramid<T>.GetBestPyramidLevel(pyramidLevels,
                args.Raster.CellSize, PyramidSelectionRatio);
            var processData = new FallbackLowresProcessTilesData
            {
                Args = args,
                ArgsClone = argsClone,
                OutData = outData,
                NoDataValue = NoDataValue
            };
            // The callback is static and gets its state through the struct, so nothing is
            // captured. Tiles may run in parallel and all write into the same outData, and
            // cancellation is checked again before each tile.
            RasterOperations.ProcessTiles_FallbackToLowerRes(dataSource, pl, argsClone.Raster.Extent, true, processData,
                static (FallbackLowresProcessTilesData data, long tileIndex, RasterDefinition subsetRaster, Memory<T> tileBuffer) =>
                {
                    if (data.Args.Reporter.CancelRequested)
                        return;
                    RasterOperations.Resample(subsetRaster, tileBuffer, data.ArgsClone, data.OutData, data.NoDataValue ?? default);
                }, parIntent: ParallelizationIntent.Parallelized);
            return;
        }
        // Default path: the single-profile rasterizer handles level choice and reading itself.
        IRaster<T> ras = dataSource.AsRasterizer();
        if(PyramidSelectionRatio != 1)
        {
            // The ratio can only be set when the rasterizer also implements IPyramidLevel;
            // otherwise it is ignored.
            if (ras is IPyramidLevel pl)
                pl.PyramidSelectionRatio = PyramidSelectionRatio;
        }
        ras.Resample(args, outData);
    }

    public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        IMultiBandResamplerExtensions.Resample_NaiiveLoop(this, args, startBandIndex, bandCount, outData);
    }

    public IMultiBandRaster<T> GetPyramidLevel(int pLevel)
    {
        // pLevel indexes the per-level list directly, so a value outside 0 to PyramidCount - 1
        // throws.
        return _rasterizers[pLevel];
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        IMultiBandResamplerExtensions.SamplePoints_NaiiveLoop(this, points, startBandIndex, bandCount, outData);
    }

    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData)
    {
        var dataSource = _datasource.AsSingleProfile(bandIndex);
        ((IResample<T>)dataSource.AsRasterizer()).SamplePoints(points, outData);
    }

    public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
    {
        GetPyramidLevel(0).GetRange(range, bandIndex, result);
    }

    /// <summary>
    /// Carries callback state to the static tile callback: the original args for cancellation, the
    /// clone for resampling, and the shared output.
    /// </summary>
    private struct FallbackLowresProcessTilesData
    {
        public ResampleArgs Args;
        public ResampleArgs ArgsClone;
        public Memory<T> OutData;
        public T? NoDataValue;
    }
}
