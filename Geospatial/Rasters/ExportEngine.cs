/*
 * Writes resampled rasters into tiled writers and builds overview pyramids in which each level
 * halves the resolution of the one before it. The Write methods walk the writer's tile grid and,
 * for each tile, resample the source into a pooled buffer and pass it to WriteBlock. Overview
 * building makes each output tile at a level from a 2x2 group of tiles in the level below, so each
 * level reads the level just written. The parallel paths hand out tile indices through
 * Interlocked.Increment on a shared counter, so each Parallel.For iteration handles one distinct
 * tile whatever its loop argument is. The extension classes and wrappers expose one band of a
 * multiband source as a single-band provider by forwarding reads with a fixed band index.
 */
using CommunityToolkit.HighPerformance;
using CommunityToolkit.HighPerformance.Helpers;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using System;
using System.Buffers;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Threading;
using System.Threading.Tasks;
using Utility;
using Utility.Memory;
using Utility.Progress;
using Utility.Logging;

namespace Geospatial.Rasters;

#region - exports -
public static partial class ExportEngine
{
    #region - progress functions -

    private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger("ExportEngine");
    /// <summary>
    /// Passes a start of 0 and a factor of 0.8; with the 80 and 0.2 of GetAllOverviewProgress the
    /// two spans meet, since 0 + 0.8 * 100 = 80 and 80 + 0.2 * 100 = 100.
    /// </summary>
    public static ProgressReporter GetBaseLevelProgress(ProgressReporter input)
    {
        return input.WithProgressModifier(0, 0.8f);
    }

    public static ProgressReporter GetAllOverviewProgress(ProgressReporter input)
    {
        return input.WithProgressModifier(80, 0.2f);
    }
    /// <summary>
    /// Cumulative percentages for overview levels: level ov takes the span from entry ov to entry
    /// ov + 1. Level 0 gets start 0 and factor 0.75, and level 1 gets start 75 and factor (94 - 75)
    /// / 100 = 0.19.
    /// </summary>
    static int[] OverviewProgressValues = [0, 75, 94, 98, 99, 100];
    public static ProgressReporter GetOverviewProgress(ProgressReporter input, int ov)
    {
        // The table holds six entries, so levels 0 to 4 get a span from it. Level 5 and above get
        // start 100 and factor 0, which pins their progress at 100.
        if (ov >= OverviewProgressValues.Length - 1)
        {
            return input.WithProgressModifier(100, 0);
        }
        int startProg = OverviewProgressValues[ov];
        int endProg = OverviewProgressValues[ov + 1];
        // The subtraction is done in int before the division by 100f, so the factor is the span as
        // a fraction, for example 4 / 100f = 0.04 for level 2.
        return input.WithProgressModifier(startProg, (endProg-startProg)/100f);
    }

    #endregion

    #region - core exports -

    /// <summary>
    /// Resamples the raster over the writer's whole tile grid and writes each tile. A null reporter
    /// becomes ProgressReporter.None() so the internal paths never test for null.
    /// </summary>
    public static void Write<T>(IResample<T> raster, ITileWriter<T> writer, ProgressReporter? pr = null, ParallelizationIntent intent = ParallelizationIntent.Write)
        where T : unmanaged, IEquatable<T>
    {
        if (pr == null)
            pr = ProgressReporter.None();

        // The tiles are written one at a time when the caller asks for Single or when the writer
        // cannot accept concurrent WriteBlock calls. Otherwise they are written in parallel.
        if (intent == ParallelizationIntent.Single || !writer.CanWriteTilesInParallel)            
            WriteInternal_ST(raster, writer, pr);
        else
            WriteInternal_MT(raster, writer, pr);
    }

    /// <summary>
    /// Single-threaded path: one pooled buffer is rented once and reused for every tile. That reuse
    /// is why it must be refilled with no-data before each resample.
    /// </summary>
    static void WriteInternal_ST<T>(IResample<T> raster, ITileWriter<T> writer, ProgressReporter pr)
        where T : unmanaged, IEquatable<T>
    {
        int tileSize = writer.TileSize;
        RasterDefinition worldTileDef = writer.TiledRasterDefinition;
            
        // Both sides are compared through GetValueOrDefault, so a null no-data on one side and
        // default(T) on the other count as equal and pass.
        if(!raster.NoDataValue.GetValueOrDefault().Equals(writer.NoDataValue.GetValueOrDefault()))
            throw new ArgumentException($"Raster/Writer NoData disagreement - not currently supported.");

        T ndv = raster.NoDataValue.GetValueOrDefault();       

        // With one pool block the buffer holds exactly one tile, for example 256 * 256 = 65536
        // pixels for a tile size of 256.
        const int POOL_BLOCKS = 1;
        int tileNPx = tileSize * tileSize * POOL_BLOCKS;
        using IMemoryOwner<T> memHandle = SharedMemoryPool<T>.Rent(tileNPx, default, out Memory<T> bufData);

        int tileCt = worldTileDef.CellCount;
        for (int tIdx = 0; tIdx < worldTileDef.Rows; tIdx++)
        {
            for (int tIdc = 0; tIdc < worldTileDef.Cols; tIdc++)
            {
                // The 1D tile index serves both to derive the tile's raster definition and as the
                // block index given to WriteBlock, so both must use the same grid ordering.
                int tIdx1d = worldTileDef.CellIndex(tIdx, tIdc);
                RasterDefinition tileDef = worldTileDef.GetCellRasterDefinition(tIdx1d, tileSize);
                // See that fill...
                // raster.Resample() called below *must* write to every pixel - due to ArrayPool shared memory pooling. 
                // This resample call includes the ValidExtent - so we will get back ndv outside of the valid extent.
                bufData.Span.Fill(ndv);
                // WithoutBufferClear leaves the buffer as passed in, so the no-data fill just
                // above is what covers pixels the resample does not touch.
                ResampleArgs args = new(tileDef, SamplingParams.WithoutBufferClear);
                raster.Resample(args, bufData);

                writer.WriteBlock(tIdx1d, bufData);
                // Progress uses the index of the tile just written, not a count. With 4 tiles it
                // reports 0, 25, 50 and 75, so this method never reports 100 itself.
                pr.ReportProgress((int)(100.0f  * tIdx1d / tileCt));
            }
        }
    }
    #endregion

    /// <summary>
    /// Multithreaded path: Parallel.For runs tileCt iterations, and each claims its tile from the
    /// shared counter rather than using the loop argument.
    /// </summary>
    static void WriteInternal_MT<T>(IResample<T> raster, ITileWriter<T> writer, ProgressReporter pr)
        where T : unmanaged, IEquatable<T>
    {
        int tileSize = writer.TileSize;
        RasterDefinition worldTileDef = writer.TiledRasterDefinition;

        if (!raster.NoDataValue.GetValueOrDefault().Equals(writer.NoDataValue.GetValueOrDefault()))
            throw new ArgumentException($"Raster/Writer NoData disagreement - not currently supported.");

        T ndv = raster.NoDataValue.GetValueOrDefault();

        int tileCt = worldTileDef.CellCount;
        // Starts at -1 so the first Interlocked.Increment returns 0. tileCt increments then yield
        // exactly indices 0 to tileCt - 1.
        int nextTile = -1;

        #region - write one tile -
        // Counts completed tiles for progress. It is separate from nextTile because tiles finish
        // in a different order than they are claimed.
        int tilesDone = 0;
        object reportLock = new object();
        void writeNext(int _)
        {
            int tIdx1d = Interlocked.Increment(ref nextTile);
            var tileDef = worldTileDef.GetCellRasterDefinition(tIdx1d, tileSize);

            // An iteration that sees cancellation returns before renting or writing, so its
            // claimed tile is left unwritten.
            if (pr.CancelRequested)
                return;

            const int POOL_BLOCKS = 1;
            int tileNPx = tileSize * tileSize * POOL_BLOCKS;
            using IMemoryOwner<T> memHandle = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> bufData);

            // raster.Resample() called below *must* write to every pixel - due to ArrayPool shared memory pooling. 
            // This resample call includes the ValidExtent - so we will get back ndv outside of the valid extent.
            ResampleArgs args = new(tileDef, SamplingParams.WithoutBufferClear);
            raster.Resample(args, bufData);            
            writer.WriteBlock(tIdx1d, bufData);
            // The lock keeps the increment and the report together, so the counts reported rise in
            // step. With 4 tiles it reports 25, 50, 75 and 100 in completion order.
            lock (reportLock)
                pr.ReportProgress((int)(100.0f * ++tilesDone / tileCt));
        }
        #endregion

        // Parallel.For returns only after every iteration has finished. An exception thrown in an
        // iteration reaches the caller wrapped in an AggregateException.
        System.Threading.Tasks.Parallel.For(0, tileCt, writeNext);
    }

    #region - creating pyramids / overviews -

    /// <summary>
    /// Builds each pyramid level from the one before it, starting from baseData, after checking
    /// that the cell sizes double at each level.
    /// </summary>
    public static void CreateOverviews<T, RW>(
    ITileProvider<T> baseData,
    IList<RW> pyramidLevels,
    ProgressReporter? pr = null,
    ParallelizationIntent intent = ParallelizationIntent.Write)
        where T : unmanaged, INumber<T>
        where RW : ITileReaderWriter<T>
    {
        if (pr == null)
            pr = ProgressReporter.None();

        CheckPyramidLevels(baseData, pyramidLevels);

        // The order is required: level pLevel reads level pLevel - 1, which must be fully written
        // by the previous pass.
        for (int pLevel = 0; pLevel < pyramidLevels.Count; pLevel++)
        {
            ITileProvider<T> inputLevel;
            if (pLevel == 0)
                inputLevel = baseData;
            else
                inputLevel = (ITileProvider<T>)pyramidLevels[pLevel - 1];
            if (intent == ParallelizationIntent.Single || !pyramidLevels[pLevel].CanWriteTilesInParallel)
                CreateOverviewInternal_ST(inputLevel, pyramidLevels[pLevel], GetOverviewProgress(pr, pLevel));
            else
                CreateOverviewInternal_MT(inputLevel, pyramidLevels[pLevel], GetOverviewProgress(pr, pLevel));
        }

        // Reports 100 explicitly because the per-level reporters stop short of the end of their
        // spans.
        pr.ReportProgress(100);
    }

    /// <summary>
    /// Multiband variant: for each level, every profile is reduced separately through
    /// single-profile views of the input and the output, and then the level is flushed.
    /// </summary>
    public static void CreateOverviews<T, RW>(
    IMultiBandTileProvider<T> baseData,
    IList<RW> pyramidLevels,
    ProgressReporter? pr = null,
    ParallelizationIntent intent = ParallelizationIntent.Write)
        where T : unmanaged, INumber<T>
        where RW : IMultiBandTileReaderWriter<T>
    {
        if (pr == null)
            pr = ProgressReporter.None();

        CheckPyramidLevels(baseData, pyramidLevels);

        for (int pLevel = 0; pLevel < pyramidLevels.Count; pLevel++)
        {
            IMultiBandTileProvider<T> inputLevel;
            if (pLevel == 0)
                inputLevel = baseData;
            else
                inputLevel = (IMultiBandTileProvider<T>)pyramidLevels[pLevel - 1];

            var outputLevel = pyramidLevels[pLevel];
            // The base's ProfileCount bounds the loop at every level, so each level is read and
            // written with that many profiles.
            for (int profileIdx = 0; profileIdx < baseData.ProfileCount; profileIdx++)
            {
                // This isn't the greatest approach -wasteful creation of single profile-based wrapper.
                var singleProfileInput = inputLevel.AsSingleProfileProviderRef(profileIdx);
                ITileReaderWriter<T> singleProfileWriter = outputLevel.AsSingleProfileWriter(profileIdx);
                // Every profile of a level reports into the same level span from
                // GetOverviewProgress.
                if (intent == ParallelizationIntent.Single || !singleProfileWriter.CanWriteTilesInParallel)
                    CreateOverviewInternal_ST(singleProfileInput, singleProfileWriter, GetOverviewProgress(pr, pLevel));
                else
                    CreateOverviewInternal_MT(singleProfileInput, singleProfileWriter, GetOverviewProgress(pr, pLevel));
            }

            // Flushing after all profiles are written and before the next level reads this one as
            // its input.
            outputLevel.Flush();
        }

        pr.ReportProgress(100);
    }

    /// <summary>
    /// Requires level i to have a cell size of base * 2^(i + 1) within a relative tolerance of
    /// 0.001. With a base of 10, level 1 must be 40: 40.03 is off by 0.00075 and passes, while
    /// 40.05 is off by 0.00125 and throws. An empty list passes.
    /// </summary>
    static void CheckPyramidLevels<RW>(
        IRasterDefinition baseData,
        IList<RW> pyramids)
    where RW : IRasterDefinition
    {
        #region - argument checking / fail emergency - check cellsizes are incrementing powers of 2 -
        {
            double refCellSize = baseData.RasterDefinition.CellSize;
            for (int pyrIdx = 0; pyrIdx < pyramids.Count; pyrIdx++)
            {
                // Despite its name, this holds the level's cell size, not a ratio.
                double loopPyrRatio = pyramids[pyrIdx].RasterDefinition.CellSize;

                double expectedSizeFract = 0.001;
                double expectedSizeOfNextOverview = refCellSize * Math.Pow(2, (pyrIdx + 1));
                double variation_from_expectation = Math.Abs(expectedSizeOfNextOverview - loopPyrRatio);
                if (variation_from_expectation / expectedSizeOfNextOverview > expectedSizeFract)
                    throw new Exception("Pyramid cellsize disagreement. Must be incrementing powers of 2.");
            }
        }
        #endregion
    }

    /// <summary>
    /// Integer variant of CreateOverviews. It repeats the cell-size check of CheckPyramidLevels
    /// inline and takes no ParallelizationIntent, so only the writer's CanWriteTilesInParallel
    /// decides how tiles are scheduled.
    /// </summary>
    public static void CreateDiscreteOverviews<T, RW>(
    ITileProvider<T> baseData,
    IList<RW> pyramidLevels,
    ProgressReporter? pr = null)
        where T : unmanaged, IBinaryInteger<T>
        where RW : ITileReaderWriter<T>
    {
        if (pr == null)
            pr = ProgressReporter.None();

        #region - argument checking / fail emergency - check cellsizes are incrementing powers of 2 -
        {
            double refCellSize = baseData.RasterDefinition.CellSize;
            for (int pyrIdx = 0; pyrIdx < pyramidLevels.Count; pyrIdx++)
            {
                double loopPyrRatio = pyramidLevels[pyrIdx].RasterDefinition.CellSize;

                double expectedSizeFract = 0.001;
                double expectedSizeOfNextOverview = refCellSize * Math.Pow(2, (pyrIdx + 1));
                double variation_from_expectation = Math.Abs(expectedSizeOfNextOverview - loopPyrRatio);
                if (variation_from_expectation / expectedSizeOfNextOverview > expectedSizeFract)
                    throw new Exception("Pyramid cellsize disagreement. Must be incrementing powers of 2.");
            }
        }
        #endregion

        for (int pLevel = 0; pLevel < pyramidLevels.Count; pLevel++)
        {
            ITileProvider<T> inputLevel;
            if (pLevel == 0)
                inputLevel = baseData;
            else
                inputLevel = (ITileProvider<T>)pyramidLevels[pLevel - 1];
            // Discrete levels use SampleInternal rather than AverageInternal, so integer class
            // values are picked instead of blended. Tiles are built in parallel unless the level's
            // writer cannot write tiles in parallel.
            CreateDiscreteOverviewInternal_MT(inputLevel, pyramidLevels[pLevel], GetOverviewProgress(pr, pLevel));
        }

        pr.ReportProgress(100);
    }

    /// <summary>
    /// Single-threaded overview level: the four quadrant buffers and the output buffer are rented
    /// once without fill and reused for every target tile, in index order.
    /// </summary>
    static void CreateOverviewInternal_ST<T>(
        ITileProvider<T> baseData,
        ITileWriter<T> writer,
        ProgressReporter pr)
        where T : unmanaged, INumber<T>
    {
        #region - allocate tilebuffers used in threading -
        int oldTileSize = baseData.TileSize;
        // All five buffers are sized from the source tile. The output buffer handed to WriteBlock
        // therefore has the source tile's pixel count.
        int oldTileNPx = oldTileSize * oldTileSize;
        int targetTileCount = writer.TileCount;

        // 2x2 blocks needed for each target block, and another buffer for output. Just allocate all of these here.
        using var tileLLMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> bufferLL);
        using var tileLRMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> bufferLR);
        using var tileULMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> bufferUL);
        using var tileURMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> bufferUR);
        using var tileOutMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> outTileMem);
        #endregion

        for (int tIdx = 0; tIdx < targetTileCount; tIdx++)
        {
            SolveSinglePyramid(
                baseData, writer, tIdx, bufferUL, bufferUR, bufferLL, bufferLR, outTileMem);

            writer.WriteBlock(tIdx, outTileMem);

            // As in WriteInternal_ST, progress uses the tile index, so the last tile reports 100 *
            // (n - 1) / n.
            pr.ReportProgress((int)(100.0f * tIdx / targetTileCount));
        }
    }

    /// <summary>
    /// Multithreaded overview level: each iteration rents its own quadrant buffers filled with ndv,
    /// plus an unfilled output buffer, so threads share no memory.
    /// </summary>
    static void CreateOverviewInternal_MT<T>(
    ITileProvider<T> baseData,
    ITileWriter<T> writer,
    ProgressReporter pr)
    where T : unmanaged, INumber<T>
    {
        #region - allocate tilebuffers used in threading -
        int oldTileSize = baseData.TileSize;
        int oldTileNPx = oldTileSize * oldTileSize;
        int targetTileCount = writer.TileCount;

        T ndv = baseData.NoDataValue.GetValueOrDefault();
        #endregion

        #region - parallely add the next overview -
        object reportLock = new object();
        // Unlike the other parallel paths, this counter is the claim counter, not a completion
        // count, and it starts at -1 so the first claim is tile 0.
        int tilesDone = -1;
        void catTile(int _)
        {
            // the current tile in the new image that we're going to write. 
            int tileProcessing = Interlocked.Increment(ref tilesDone);

            using var tileULMem = SharedMemoryPool<T>.Rent(oldTileNPx, ndv, out Memory<T> bufferUL);
            using var tileURMem = SharedMemoryPool<T>.Rent(oldTileNPx, ndv, out Memory<T> bufferUR);
            using var tileLLMem = SharedMemoryPool<T>.Rent(oldTileNPx, ndv, out Memory<T> bufferLL);
            using var tileLRMem = SharedMemoryPool<T>.Rent(oldTileNPx, ndv, out Memory<T> bufferLR);

            // Each output pixel will be fully written to in the following function
            // we are therefore not using allocated memory initialized with NDV
            using var tileOutMem = SharedMemoryPool<T>.RentNoFill(oldTileNPx, out Memory<T> outTileMem);

            SolveSinglePyramid(
                baseData, writer, tileProcessing, bufferUL, bufferUR, bufferLL, bufferLR, outTileMem);

            writer.WriteBlock(tileProcessing, outTileMem);

            // Reports only on every tenth claimed index (0, 10, 20, ...). Since claims finish out
            // of order, the values reported may not rise steadily.
            if(tileProcessing%10 == 0)
                lock (reportLock)                    
                    pr.ReportProgress((int)(100.0f * tileProcessing / targetTileCount));
        }
        #endregion

        System.Threading.Tasks.Parallel.For(0, targetTileCount, catTile);
    }

    /// <summary>
    /// Fills bufOut for target tile tIdx. Target tile (r, c) maps to source tiles (2r, 2c), (2r, 2c
    /// + 1), (2r + 1, 2c) and (2r + 1, 2c + 1); for example, tile (3, 5) reads (6, 10), (6, 11),
    /// (7, 10) and (7, 11). Each source tile is reduced into one quadrant of the output.
    /// </summary>
    static void SolveSinglePyramid<T>(
        ITileProvider<T> baseData,
        ITileWriter<T> writer,
        int tIdx, 
        Memory<T> bufUL, Memory<T> bufUR, Memory<T> bufLL, Memory<T> bufLR, Memory<T> bufOut)
        where T : unmanaged, INumber<T>
    {
        int oldTileSize = baseData.TileSize;
        T ndv = baseData.NoDataValue.GetValueOrDefault();

        // The referenced tile in the new image
        Pixel targetTileRC = writer.TiledRasterDefinition.CellIndex2D(tIdx); 

        // In the case of a badly chosen tile size, we might need to read non-existent tiles from the old image. Skip those reads.

        // Compute the bounds of the two by two pixel grid we're using to solve this pyramid level.
        Pixel outPx = new(targetTileRC.Row * 2, targetTileRC.Column * 2);

        // The right, lower and lower-right neighbours of the upper-left source tile complete the
        // 2x2 group.
        Pixel ur = outPx.Right();
        Pixel ll = outPx.Bottom();
        Pixel lr = ll.Right();
        // Each tile is checked against the source's tile grid. At the right or bottom edge of a
        // grid with an odd count, the neighbours fall outside and are skipped below.
        bool outTileInRange = baseData.TiledRasterDefinition.InRange(outPx);
        bool urInRange = baseData.TiledRasterDefinition.InRange(ur);
        bool loInRange = baseData.TiledRasterDefinition.InRange(ll);
        bool lrInRange = baseData.TiledRasterDefinition.InRange(lr);

        // The upper-left source tile must exist. It is missing only when the writer's tile grid
        // reaches past half the source grid, and that is treated as a hard error.
        if (!outTileInRange)
            throw new Exception($"Logic error: Tile not in range.");
        else
            baseData.ReadBlock(outPx, bufUL); // always in bounds bc of check above
        // The last two arguments select the quadrant: (0, 0) upper-left, (0, half) right, (half,
        // 0) lower and (half, half) lower-right. With a tile size of 256, half is 128.
        AverageInternal(bufUL.Span, bufOut.Span, oldTileSize, ndv, 0, 0);

        // if there's not a right edge, so skip, b/c NDV in init. 
        if (urInRange)
        {
            baseData.ReadBlock(ur, bufUR);
            AverageInternal(bufUR.Span, bufOut.Span, oldTileSize, ndv, 0, oldTileSize / 2);
        }

        // if there's not a bottom edge, skip, b/c NDV in init. 
        if (loInRange)
        {
            baseData.ReadBlock(ll, bufLL);
            AverageInternal(bufLL.Span, bufOut.Span, oldTileSize, ndv, (oldTileSize / 2), 0);
        }

        // Handle base non-integer tile edges. If this if condition is
        // satisfied, we will set at most 2 pixels, but we definitely need a full 2x2 block read.
        if (lrInRange)
        {
            baseData.ReadBlock(lr, bufLR);
            AverageInternal(bufLR.Span, bufOut.Span, oldTileSize, ndv, (oldTileSize / 2), (oldTileSize / 2));
        }

        // Runs after all quadrants are filled, passing the output tile's own raster definition
        // together with the writer's ValidExtent and ndv.
        RasterDefinition oldTileRaster = writer.GetTileRaster(tIdx);
        RasterOperations.PreserveRegion(oldTileRaster, bufOut, writer.ValidExtent, ndv);
    }

    /// <summary>
    /// Discrete overview level for integer classes. It has the same 2x2 mapping as
    /// SolveSinglePyramid but calls SampleInternal, and it handles the whole tile inside each
    /// iteration.
    /// </summary>
    static void CreateDiscreteOverviewInternal_MT<T>(
        ITileProvider<T> baseData, 
        ITileWriter<T> writer,
        ProgressReporter pr)
        where T : unmanaged, IBinaryInteger<T>
    {
        #region - allocate tilebuffers used in threading -
        int tileSize = baseData.TileSize;
        int tileNPx = tileSize * tileSize;
        int targetTileCount = writer.TileCount;

        T ndv = baseData.NoDataValue.GetValueOrDefault();
        #endregion

        #region - parallely add the next overview -
        object reportLock = new object();
        // curTile is the claim counter, starting at -1 so the first tile is 0. tilesDone counts
        // finished tiles for progress.
        int curTile = -1;
        int tilesDone = 0;
        void catTile(int _)
        {
            int tIdx = Interlocked.Increment(ref curTile);

            // The referenced tile in the new image
            Pixel outTileRC = writer.TiledRasterDefinition.CellIndex2D(tIdx);

            // Compute the bounds of the two by two pixel grid we're using to solve this pyramid level.
            Pixel outPx = new(outTileRC.Row * 2, outTileRC.Column * 2);
            Pixel ur = outPx.Right();
            Pixel ll = outPx.Bottom();
            Pixel lr = ll.Right();
            bool outTileInRange = baseData.TiledRasterDefinition.InRange(outPx);
            bool urInRange = baseData.TiledRasterDefinition.InRange(ur);
            bool loInRange = baseData.TiledRasterDefinition.InRange(ll);
            bool lrInRange = baseData.TiledRasterDefinition.InRange(lr);

            // Thrown inside an iteration, this reaches the caller as an AggregateException from
            // Parallel.For on the parallel path, or directly on the sequential path.
            if (!outTileInRange)
                throw new Exception($"Logic error: Tile not in range.");

            // in the case of a badly chosen tile size, we might need to read non-existent tiles from the old image. 
            // Skip those reads.

            // Here's where we rent the buffers - after that all subsequent reads will happen correctly.
            using var tileULMem = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> bufULGen);
            using var tileURMem = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> bufURGen);
            using var tileLLMem = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> bufLLGen);
            using var tileLRMem = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> bufLRGen);

            // Quadrants whose source tile is skipped below are not written, so the output
            // starts as NDV
            using var tileOutMem = SharedMemoryPool<T>.Rent(tileNPx, ndv, out Memory<T> outTileMem);

            // always read the UL block, because we know that exists. 
            baseData.ReadBlock(outPx, bufULGen);
            // The quadrant offsets follow the same layout as in SolveSinglePyramid.
            SampleInternal(bufULGen.Span, outTileMem.Span, tileSize, ndv, 0, 0);

            // if there's not a right edge, so skip, b/c NDV in init. 
            if (urInRange)
            {
                baseData.ReadBlock(ur, bufURGen);
                SampleInternal(bufURGen.Span, outTileMem.Span, tileSize, ndv, 0, tileSize / 2);
            }

            // if there's not a bottom edge, skip, b/c NDV in init. 
            if (loInRange)
            {
                baseData.ReadBlock(ll, bufLLGen);
                SampleInternal(bufLLGen.Span, outTileMem.Span, tileSize, ndv, tileSize / 2, 0);
            }

            // Handle base non-integer tile edges. If this if condition is
            // satisfied, we will set at most 2 pixels, but we definitely need a full 2x2 block read.
            if (lrInRange)
            {
                baseData.ReadBlock(lr, bufLRGen);
                SampleInternal(bufLRGen.Span, outTileMem.Span, tileSize, ndv, tileSize / 2, tileSize / 2);
            }

            // Written only after all available quadrants are sampled. Quadrants without a source
            // tile keep the ndv fill from Rent.
            writer.WriteBlock(tIdx, outTileMem);

            lock (reportLock)
                pr.ReportProgress((int)(100.0f * ++tilesDone / targetTileCount));
        }
        #endregion

        // When the writer cannot write concurrently, the same catTile runs in a plain loop. The
        // claim counter still yields indices 0 to targetTileCount - 1 in order.
        if (writer.CanWriteTilesInParallel)
            System.Threading.Tasks.Parallel.For(0, targetTileCount, catTile);
        else
            for (int i = 0; i < targetTileCount; i++)
                catTile(i);
    }
    #endregion

    #region - multiband -

    /// <summary>
    /// Multiband write: always single-threaded and reports no progress.
    /// </summary>
    public static void Write<T>(
        IMultiBandResampler<T> raster,
        ITileWriter<T> writer) 
        where T : unmanaged, IEquatable<T>
    {
        WriteInternal_ST(raster, writer);
    }

    static void WriteInternal_ST<T>(IMultiBandResampler<T> raster, ITileWriter<T> writer)
        where T : unmanaged, IEquatable<T>
    {
        #region - force - make this rgb for now ------------
        // Only three-profile sources are accepted, because the interleave below writes three
        // values per pixel.
        if (raster.ProfileCount != 3)
            throw new Exception("Hardcoded to rgb images for now.");
        #endregion

        int tileSize = writer.TileSize;
        RasterDefinition worldTileDef = writer.TiledRasterDefinition;

        if (!raster.NoDataValue.GetValueOrDefault().Equals(writer.NoDataValue.GetValueOrDefault()))
            throw new ArgumentException($"Raster/Writer NoData disagreement - not currently supported.");

        T ndv = raster.NoDataValue.GetValueOrDefault();

        // The packed buffer holds three values per pixel, so it is rented at three times tileNPx.
        // Each band buffer holds one value per pixel.
        int tileNPx = tileSize * tileSize ;
        using IMemoryOwner<T> memHandle = SharedMemoryPool<T>.Rent(tileNPx * raster.ProfileCount, default, out Memory<T> bufDataPacked);
        using IMemoryOwner<T> memHandle2 = SharedMemoryPool<T>.Rent(tileNPx, default, out Memory<T> bDataBand1);
        using IMemoryOwner<T> memHandle3 = SharedMemoryPool<T>.Rent(tileNPx, default, out Memory<T> bDataBand2);
        using IMemoryOwner<T> memHandle4 = SharedMemoryPool<T>.Rent(tileNPx, default, out Memory<T> bDataBand3);

        // The order of this array sets the band order, so band 1 lands at offset 0 of each packed
        // pixel, band 2 at 1 and band 3 at 2.
        Memory<T>[] flatBufs = { bDataBand1, bDataBand2, bDataBand3 };
        var memPacked = bufDataPacked.Span;
        var b1 = bDataBand1.Span;
        var b2 = bDataBand2.Span;
        var b3 = bDataBand3.Span;
        for (int tIdx = 0; tIdx < worldTileDef.Rows; tIdx++)
        {
            for (int tIdc = 0; tIdc < worldTileDef.Cols; tIdc++)
            {
                int tIdx1d = worldTileDef.CellIndex(tIdx, tIdc);
                RasterDefinition tileDef = worldTileDef.GetCellRasterDefinition(tIdx1d, tileSize);
                // See that fill...
                // raster.Resample() called below *must* write to every pixel - due to ArrayPool shared memory pooling. 
                // This resample call includes the ValidExtent - so we will get back ndv outside of the valid extent.
                bufDataPacked.Span.Fill(ndv);
                // The band buffers are refilled because resampling with WithoutBufferClear leaves
                // untouched pixels as they were from the previous tile.
                b1.Fill(ndv);
                b2.Fill(ndv);
                b3.Fill(ndv);
                ResampleArgs args = new(tileDef, SamplingParams.WithoutBufferClear);
                // Resamples profiles starting at 0, ProfileCount of them, into the three band
                // buffers in flatBufs order.
                raster.Resample(args, 0, raster.ProfileCount, flatBufs);

                #region - interleave -
                // Pixel i goes to packed entries 3i, 3i + 1 and 3i + 2; for example, pixel 2 fills
                // entries 6, 7 and 8.
                for (int i = 0; i < tileSize * tileSize; i++)
                {
                    memPacked[i * 3 + 0] = b1[i];
                    memPacked[i * 3 + 1] = b2[i];
                    memPacked[i * 3 + 2] = b3[i];
                }
                #endregion

                // The interleaved buffer goes to the writer as one block at the same 1D index used
                // for the tile's raster definition.
                writer.WriteBlock(tIdx1d, bufDataPacked);
            }
        }
    }
    #endregion
}
#endregion


/// <summary>
/// A pyramid of multiband tile providers sharing one profile count. Single-band views are built
/// from it by the extensions below.
/// </summary>
public interface IMultiBandPyramidTileProvider<T> : ISurface<T>
    where T : unmanaged, IEquatable<T>
{
    int ProfileCount { get; }
    /// <summary>
    ///  Each array of IMultiBandTileProvider<T> represents a complete view over the band images. These are ordered from
    ///  most highest resolution to the lowest resolution, from up to down. 
    /// </summary>
    IMultiBandTileProvider<T>[] PyramidLevel { get; }
    /// <summary>
    /// On an empty PyramidLevel, FirstOrDefault yields null despite the null-forgiving operator.
    /// </summary>
    public IMultiBandTileProvider<T> BasePyramidLevel => PyramidLevel.FirstOrDefault()!;
    /// <summary>
    ///  optional cache of single band views; null disables caching.
    /// </summary>
    public ConcurrentDictionary<int, IPyramidTileProvider<T>>? CachedBands => null;
}

public static class IMultiBandPyramidTileProviderExtensions
{
    /// <summary>
    ///  returns a reference to the single band view. Read operations are proxied towards the
    ///  multiband reader.
    /// </summary>
    public static IPyramidTileProvider<T> AsSingleProfile<T>(this IMultiBandPyramidTileProvider<T> src, int bandIndex)
        where T : unmanaged, IEquatable<T>
    {
        PinnedBandPyramidTileProvider<T> pinned;
        // A cached view is returned as is, so repeated calls with the same band share one view.
        if(src.CachedBands is not null && src.CachedBands.TryGetValue(bandIndex, out IPyramidTileProvider<T>? cached))
            return cached;

        // Built only on a cache miss or when caching is off. Without a cache, every call builds
        // fresh per-level wrappers.
        pinned = new PinnedBandPyramidTileProvider<T>(src, bandIndex);

        // TryGetValue and the indexer are separate steps, so callers that miss at the same time
        // may each build a view. The indexer keeps the last one stored.
        if (src.CachedBands is not null)
            src.CachedBands[bandIndex] = pinned; 

        return pinned;
    }

    /// <summary>
    /// The fallback flag is set on the new BandedRasterPyramid through its initializer.
    /// </summary>
    public static IMultiBandRaster<T> AsRaster<T>(this IMultiBandPyramidTileProvider<T> src, bool fallbackToLowerResOnReadFailure = false)
        where T : unmanaged, IEquatable<T> => new BandedRasterPyramid<T>(src) { FallbackToLowerResOnReadFailure = fallbackToLowerResOnReadFailure}; 
}

/// <summary>
/// Single-band view of a pyramid: one forwarding tile provider per level, each fixed to bandIndex.
/// ValidExtent and NoDataValue are read through from the source on each access.
/// </summary>
internal class PinnedBandPyramidTileProvider<T> : IPyramidTileProvider<T>
where T : unmanaged, IEquatable<T>
{
    readonly IMultiBandPyramidTileProvider<T> _src;
    public ITileProvider<T>[] PyramidLevel { get; init; }
    public Extent ValidExtent => _src.ValidExtent;
    public T? NoDataValue => _src.NoDataValue;
    public PinnedBandPyramidTileProvider(IMultiBandPyramidTileProvider<T> src, int bandIndex)
    {
        _src = src;
        // The per-level wrappers are built once here, from the levels the source exposes at
        // construction.
        PyramidLevel = new ITileProvider<T>[src.PyramidLevel.Length];
        for (int i = 0; i < src.PyramidLevel.Length; i++)
            PyramidLevel[i] = src.PyramidLevel[i].AsSingleProfileProvider(bandIndex);
    }
}
public static class IMultiBandRasterProviderExtensions
{
    #region - read data functions -
    /// <summary>
    /// Assembles one whole profile into data block by block: each block is read into a scratch
    /// array and copied into its place through the block's raster definition.
    /// </summary>
    public static void ReadProfile<T>(this IMultiBandRasterProvider<T> src, int profileIndex, Memory<T> data) where T : unmanaged, IEquatable<T>
    {
        // data must hold exactly one profile's cells, and profileIndex must be in 0 to
        // ProfileCount - 1. Anything else throws ArgumentException.
        if (data.Length != src.RasterDefinition.CellCount) throw new ArgumentException();
        if (profileIndex >= src.ProfileCount || profileIndex < 0) throw new ArgumentException();

        src.RasterDefinition.GetBlockDimensions(src.BlockSize, out int nBlockRows, out int nBlockCols);
        int nBlocks = nBlockRows * nBlockCols;

        // One scratch array sized to a block is reused for every block, since each block is copied
        // out before the next read.
        T[] buf = new T[src.BlockSize.PixelCount];
        for (int i = 0; i < nBlocks; i++)
        {
            RasterDefinition blockDef = src.RasterDefinition.GetBlockRaster(src.BlockSize, i);
            src.ReadBlock(profileIndex, i, buf);
            RasterOperations.CopyTo(blockDef, buf, src.RasterDefinition, data);
        }
    }
    public static T[] ReadProfile<T>(this IMultiBandRasterProvider<T> src, int profileIndex) where T : unmanaged, IEquatable<T>
    {
        // Allocates CellCount elements, one full profile, and fills it through the Memory overload
        // above.
        T[] _r = new T[src.RasterDefinition.CellCount];
        ReadProfile(src, profileIndex, _r.AsMemory());
        return _r;
    }
    #endregion

    #region - convert to rasterizer --------------------------
    /// <summary>
    /// The rasterizer never disposes its source, so ownsDataSource changes nothing yet: both
    /// values give the same read-through wrapper.
    /// </summary>
    public static IMultiBandRaster<T> AsBandedRasterizer<T>(this IMultiBandRasterProvider<T> datasource, bool ownsDataSource, bool readSourceAndDisconnect = false) where T : unmanaged, IEquatable<T>
        => datasource.AsBandedRasterizer(readSourceAndDisconnect);

    /// <summary>
    /// With readSourceAndDisconnect, every profile is read into memory at once and the returned
    /// raster no longer needs the source. Otherwise a wrapper around the source is returned.
    /// </summary>
    public static IMultiBandRaster<T> AsBandedRasterizer<T>(this IMultiBandRasterProvider<T> datasource, bool readSourceAndDisconnect = false) where T : unmanaged, IEquatable<T>
    {
        if (readSourceAndDisconnect)
        {
            // import everything. 
            int nProfiles = datasource.ProfileCount;
            // Just literally load the range queried.
            return new MultiBandRaster<T>(
                datasource.RasterDefinition,
                Enumerable.Range(0, nProfiles).Select(t => datasource.ReadProfile(t)).ToArray(),
                datasource.NoDataValue);
        }
        else
        {
            return new BandedDataSourceRasterizer<T>(datasource);
        }
    }
    #endregion
}


public static class IMultiBandTileProviderExtensions
{
    #region - Rasterize ---------------
    /// <summary>
    /// Wraps the multiband tile provider as a BandedTiledRaster.
    /// </summary>
    public static IMultiBandRaster<T> AsRasterizer<T>(this IMultiBandTileProvider<T> tp) where T : unmanaged, IEquatable<T>
        => new BandedTiledRaster<T>(tp);

    #endregion

    /// <summary>
    /// The returned struct is boxed because it is returned as ITileProvider&lt;T&gt;. Each call
    /// creates a new wrapper around the same source.
    /// </summary>
    public static ITileProvider<T> AsSingleProfileProviderRef<T>(this IMultiBandTileProvider<T> tp, int pfIdx)
        where T : unmanaged, IEquatable<T>
        => new SingleBandTileProviderRef<T>(tp, pfIdx);

    public static ITileProvider<T> AsSingleProfileProvider<T>(this IMultiBandTileProvider<T> tp, int bandIndex)
        where T : unmanaged, IEquatable<T>
        => new SingleBandTileProvider<T>(tp, bandIndex);
}

#region - wraps profile as ITileProvider ----------------------
/// <summary>
/// Forwards every member to the multiband source and passes its fixed profile index to ReadBlock.
/// </summary>
internal readonly struct SingleBandTileProviderRef<T> : ITileProvider<T>
       where T : unmanaged, IEquatable<T>
{
    readonly IMultiBandTileProvider<T> _ts; readonly int _pfIdx;
    #region - Boilerplate -
    public Extent ValidExtent => _ts.ValidExtent;
    public T? NoDataValue => _ts.NoDataValue;
    public BlockSize BlockSize => _ts.BlockSize;
    public RasterDefinition RasterDefinition => _ts.RasterDefinition;
    public int TileSize => _ts.TileSize;
    public RasterDefinition TiledRasterDefinition => _ts.TiledRasterDefinition;
    public SingleBandTileProviderRef(IMultiBandTileProvider<T> timeSeries, int pf)
    {
        _ts = timeSeries; _pfIdx = pf;
    }
    #endregion
    /// <summary>
    /// The bool result is the multiband source's ReadBlock result, passed through unchanged.
    /// </summary>
    public bool ReadBlock(long blockIndex, Memory<T> block) => _ts.ReadBlock(_pfIdx, blockIndex, block);
}

/// <summary>
/// Class counterpart of SingleBandTileProviderRef, used for the per-level views of
/// PinnedBandPyramidTileProvider. It forwards the same members.
/// </summary>
internal class SingleBandTileProvider<T> : ITileProvider<T>
where T : unmanaged, IEquatable<T>
{
    readonly IMultiBandTileProvider<T> _src;
    readonly int _bandIndex;
    public BlockSize BlockSize => _src.BlockSize;
    public RasterDefinition RasterDefinition => _src.RasterDefinition;
    public Extent ValidExtent => _src.ValidExtent;
    public T? NoDataValue => _src.NoDataValue;
    public int TileSize => _src.TileSize;
    public RasterDefinition TiledRasterDefinition => _src.TiledRasterDefinition;
    public SingleBandTileProvider(IMultiBandTileProvider<T> src, int bandIndex)
    {
        _src = src;
        _bandIndex = bandIndex; 
    }
    public bool ReadBlock(long blockIndex, Memory<T> block) => _src.ReadBlock(_bandIndex, blockIndex, block);
}
#endregion

public static class IMultiBandTileReaderWriterExtensions
{
    /// <summary>
    /// Each call returns a new SingleProfileChainWriter bound to writer and profileIndex.
    /// </summary>
    public static ITileReaderWriter<T> AsSingleProfileWriter<T>(
        this IMultiBandTileReaderWriter<T> writer, int profileIndex)
        where T : unmanaged, IEquatable<T>
    {
        return new SingleProfileChainWriter<T>(writer, profileIndex);
    }
}
