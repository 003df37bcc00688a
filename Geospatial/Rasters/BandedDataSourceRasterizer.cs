/*
 * Exposes a multi-band data source that is stored in blocks as a raster that can be resampled,
 * read by pixel range and sampled at points. Every read goes through the provider's ReadBlock, or
 * through ReadVerticalBlock when the provider reports a vertically chunked block size. Each block
 * is read into a scratch buffer and the needed cells are copied or indexed out of it. Resample
 * copies cells straight through GetRange when the target grid is registered to the source grid and
 * lies inside it; otherwise it reads the covered pixel range and hands it to
 * RasterOperations.Resample. Point sampling groups points by block first, so each block is read
 * once per band.
 */
using Geospatial.Vectors;
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Utility;
using Utility.Memory;

namespace Geospatial.Rasters;

internal class BandedDataSourceRasterizer<T> : IMultiBandRaster<T>, ICacheEviction
    where T : unmanaged, IEquatable<T>
{
    /// <summary>
    /// All public descriptors forward to this provider on each access, so nothing about the grid is
    /// cached here.
    /// </summary>
    private readonly IMultiBandRasterProvider<T> _dataSource;

    public int ProfileCount => _dataSource.ProfileCount;
    public Extent ValidExtent => _dataSource.RasterDefinition.Extent;
    public T? NoDataValue => _dataSource.NoDataValue;
    public RasterDefinition RasterDefinition => _dataSource.RasterDefinition;

    public BandedDataSourceRasterizer(IMultiBandRasterProvider<T> dataSource)
    {
        _dataSource = dataSource;
    }

    public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache cache = null)
    {
        // Runs before both paths, including the early return on an empty overlap, so outData has
        // been through EnsureBuffer whatever happens next.
        args.EnsureBuffer(outData, NoDataValue);
        // Fast path: the target grid lines up with the source grid and lies inside it, so source
        // cells can be copied with no interpolation.
        if (args.Raster.IsRegistered(RasterDefinition) && 
            RasterDefinition.Extent.ContainsOrEquals(args.Raster.Extent))
        {
            // GetRange throws unless outData's length equals this range's cell count, so this path
            // relies on the centre-covered range having exactly one pixel per output cell.
            var pr = RasterDefinition.GetPixelRange(args.Raster.Extent, PixelRangeOptions.CenterPixelCovered);
            GetRange(pr, profileIndex, outData);
            return;
        }

        // PartialPixelCovered also takes edge pixels that lie only partly inside the target
        // extent, so the resampler has source cells under every output cell.
        var prange = RasterDefinition.GetPixelRange(args.Raster.Extent, PixelRangeOptions.PartialPixelCovered);
        // No source pixels overlap the target extent, so nothing is read and outData keeps what
        // EnsureBuffer left.
        if (prange.IsNull())
            return;
        RasterDefinition sourceSubraster = RasterDefinition.GetSubRaster(prange);
        int sourceCount = prange.CellCount;
        // Not pre-filled, because its contents come from the GetRange call below; the using
        // returns it to the pool when the method ends.
        using var ownedMem1 = SharedMemoryPool<T>.RentNoFill(sourceCount, out var sourceMem);
        GetRange(prange, profileIndex, sourceMem);
        // When the source has no no-data value, default(T) is used instead, for example 0 for
        // float.
        RasterOperations.Resample(sourceSubraster, sourceMem, args, outData, NoDataValue ?? default);
    }

    public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result)
    {
        IMultiBandResamplerExtensions.Resample_NaiiveLoop(this, args, bandStart, bandCount, result);
    }

    /// <summary>
    /// Reads every block that overlaps pr for one band and copies the overlapping cells into data,
    /// which is laid out row-major as the subraster of pr.
    /// </summary>
    public void GetRange(PixelRange pr, int bandIndex, Memory<T> data)
    {
        // data must hold exactly pr.CellCount values; a range of 10 rows by 20 columns needs
        // exactly 200.
        if (data.Length != pr.CellCount)
            throw new ArgumentException(); // data span doesn't fit these dimensions exactly
        var blockSize = _dataSource.BlockSize;
        var totalRaster = this._dataSource.RasterDefinition;
        if (!totalRaster.InRange(pr))
            throw new ArgumentOutOfRangeException(nameof(pr));
        // Only the number of block columns is needed, to turn a block row and column into a linear
        // block index.
        totalRaster.GetBlockDimensions(blockSize, out int blockColCount, out _);
        PixelRange blockRange = totalRaster.GetBlockRange(blockSize, pr);
        var outputSubraster = totalRaster.GetSubRaster(pr);
        int blockPixelCount = blockSize.PixelCount;
        // One block-sized buffer is reused for every block in the loop.
        using var ownedMem1 = SharedMemoryPool<T>.Rent(blockPixelCount, out var blockMem);
        for (int blockRow = blockRange.MinRow; blockRow <= blockRange.MaxRow; blockRow++)
        {
            for (int blockCol = blockRange.MinCol; blockCol <= blockRange.MaxCol; blockCol++)
            {
                // find block raster.
                int blockIndex = blockRow * blockColCount + blockCol;
                var blockRaster = _dataSource.RasterDefinition.GetBlockRaster(blockSize, blockIndex);
                _dataSource.ReadBlock(bandIndex, blockIndex, blockMem);
                // Copies only the cells where the block and the output subraster overlap, placed
                // by their position in the grid.
                RasterOperations.CopyTo(blockRaster, blockMem, outputSubraster, data);
            }
        }
    }

    /// <summary>
    /// Uses the vertical layout when the provider has one; otherwise reads ordinary blocks once per
    /// profile.
    /// </summary>
    public void SamplePoints(Memory<Point> points, int bandStart, int bandCount, Memory<T>[] result)
    {
        var vBlockSize = _dataSource.VerticallyChunkedBlockSize;
        if (vBlockSize.IsNull())
        {
            SamplePointsByProfile(points, bandStart, bandCount, result);
        }
        else
        {
            // The vertical layout can only fill every profile at once, starting from profile 0.
            if (bandStart != 0 || bandCount != this.ProfileCount)
                throw new NotImplementedException();
            SamplePointsByVerticalBlock(points, result);
        }
    }

    /// <summary>
    /// outData is indexed relative to bandStart, so outData[0] receives profile bandStart. Each
    /// touched block is read once per profile, giving touched blocks × bandCount reads.
    /// </summary>
    private void SamplePointsByProfile(Memory<Point> points, int bandStart, int bandCount, Memory<T>[] outData)
    {
        T nodata = NoDataValue ?? default;

        var totalRaster = _dataSource.RasterDefinition;
        var pointMapToBlock = totalRaster.GetBlockPointMap(_dataSource.BlockSize, points);

        var pspan = points.Span;

        // One block buffer is reused across all profiles and blocks.
        T[] blockData = new T[_dataSource.BlockSize.PixelCount];
        for (int profileIndex = bandStart; profileIndex < bandStart + bandCount; profileIndex++)
        {
            var outSpan = outData[profileIndex - bandStart].Span; // output for this profile
            foreach (var pointsInBlock in pointMapToBlock)
            {
                var blockIndex = pointsInBlock.Key;
                var pointsInBlockList = pointsInBlock.Value;

                if (blockIndex == -1) // out of range blocks
                {
                    foreach (var pidx in pointsInBlockList)
                        outSpan[pidx] = nodata;
                    continue;
                }

                _dataSource.ReadBlock(profileIndex, blockIndex, blockData);
                var blockRaster = RasterDefinition.GetBlockRaster(_dataSource.BlockSize, blockIndex);

                foreach (var pidx in pointsInBlockList)
                {
                    // The point map put this point in this block, so -1 means the map and the
                    // block geometry disagree; that is treated as an error, not as no-data.
                    int cellIndex = blockRaster.CellIndexBounded(pspan[pidx]);
                    if (cellIndex == -1)
                        throw new Exception("Point/Block raster error.");
                    outSpan[pidx] = blockData[cellIndex];
                }
            }
        }
    }

    /// <summary>
    /// A vertical block holds one run of blockWidth consecutive row-major cells for every profile,
    /// stored profile after profile. With blockWidth 100, cell 250 is in block 2 at offset 250 -
    /// 200 = 50, and profile 3's value is at data[3 * 100 + 50] = data[350].
    /// </summary>
    private void SamplePointsByVerticalBlock(Memory<Point> points, Memory<T>[] outData)
    {
        var blockSize = _dataSource.VerticallyChunkedBlockSize;
        int blockWidth = blockSize.Width;
        var pointBlockMap = new Dictionary<int, List<int>>(); // blockIndex->point indexes (into points array)
        var rasterSize = RasterDefinition;


        var pspan = points.Span;
        for (int i = 0; i < pspan.Length; i++)
        {
            var pt = pspan[i];
            int pointCellIndex = rasterSize.CellIndexBounded(pt);
            // Points outside the raster are grouped under -1 and later receive no-data in every
            // profile.
            int blockIndex = pointCellIndex == -1 ? -1 : pointCellIndex / blockWidth;
            if(pointBlockMap.TryGetValue(blockIndex, out var list))
            {
                list.Add(i);
            }
            else
            {
                list = new List<int>();
                list.Add(i);
                pointBlockMap[blockIndex] = list;
            }
        }

        // One buffer sized to a whole vertical block, all profiles included, is reused for every
        // block.
        var data = new T[_dataSource.VerticallyChunkedBlockSize.PixelCount];
        foreach(var blockIndexMap in pointBlockMap)
        {
            int blockIndex = blockIndexMap.Key;
            if (blockIndex == -1) // out of range blocks
            {
                T nodata = NoDataValue ?? default;
                foreach (var pidx in blockIndexMap.Value)
                    for (int i = 0; i < ProfileCount; i++)
                        outData[i].Span[pidx] = nodata;
                continue;
            }
            _dataSource.ReadVerticalBlock(blockIndex, data);

            // fill in all ranges from this block
            var pointList = blockIndexMap.Value;
            foreach(var pointIndex in pointList)
            {
                var pt = pspan[pointIndex];
                // The unbounded CellIndex is used here because points grouped under a real block
                // index already had a valid cell index.
                int pointCellIndex = rasterSize.CellIndex(pt);
                int overallBlockPixelIndex = pointCellIndex - (blockIndex * blockWidth);
                for (int i = 0; i < ProfileCount; i++)
                {
                    // Profile i's run starts at i * blockWidth inside the block buffer.
                    outData[i].Span[pointIndex] = data[(i * blockWidth) + overallBlockPixelIndex];
                }
            }
        }
    }

    /// <summary>
    /// Same grouping and reading as SamplePointsByProfile, restricted to one profile and written
    /// into a single buffer.
    /// </summary>
    public void SamplePoints(Memory<Point> points, int profileIndex, Memory<T> result)
    {
        T nodata = NoDataValue ?? default;
        var res = result.Span;
        var pspan = points.Span;
        RasterDefinition outputRaster = _dataSource.RasterDefinition;
        var dict = outputRaster.GetBlockPointMap(_dataSource.BlockSize, points);
        T[] data = new T[_dataSource.BlockSize.PixelCount];
        foreach (var dictEntry in dict)
        {
            int blockIndex = dictEntry.Key;
            var pointList = dictEntry.Value;
            if (blockIndex == -1) // out of range blocks
            {
                foreach (var pidx in pointList)
                    res[pidx] = nodata;
                continue;
            }

            _dataSource.ReadBlock(profileIndex, blockIndex, data);
            var blockRaster = RasterDefinition.GetBlockRaster(_dataSource.BlockSize, blockIndex);

            foreach (var pidx in pointList)
            {
                int cellIndex = blockRaster.CellIndexBounded(pspan[pidx]);
                if (cellIndex == -1)
                    throw new Exception("Point/Block raster error.");
                res[pidx] = data[cellIndex];
            }
        }
    }

    /// <summary>
    /// Forwards only when the provider supports cache eviction; otherwise it does nothing.
    /// </summary>
    public void EvictCache()
    {
        (_dataSource as ICacheEviction)?.EvictCache();
    }
}
