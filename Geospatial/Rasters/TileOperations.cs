using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Geospatial.Vectors;
using Utility;
using Geospatial.Rasters;

namespace Geospatial.Rasters
{
    public static class TileOperations
    {
        /// <summary>
        /// Primary entry point for processing large raster layers.  Allows parallel resampling of raster layer into chunks that are then handed to an external processor
        /// </summary>
        /// <typeparam name="T">The layer cell type</typeparam>
        /// <param name="raster">The raster layer to process</param>
        /// <param name="desiredExtent">The extent to clip to. If not contained by the overall extent of the raster, then nothing happens; if it intersects then a partial raster is returned.</param>
        /// <param name="clipTilesToDesiredExtent">If true, then center-pixel coverage is used to clip individual tiles.
        /// In general this clipping is only necessary for certain rendering operations (e.g. rendering overlapping vector layers).
        /// In particular for polygons, where the clipping of individual tiles if intersecting polygons.
        /// For other to-be-rendered layer types this clipping is not necessary, and will make individual rendered images overlap, leaving "seams".
        /// </param>
        /// <param name="processAction">The logic applied to the partial raster</param>
        /// <param name="intent">Whether the pieces may be processed in parallel</param>
        public static void ProcessTiled<T>(IRaster<T> raster, Extent desiredExtent, bool clipTilesToDesiredExtent, Action<RasterDefinition, T[]> processAction,  ParallelizationIntent intent = ParallelizationIntent.Serial) where T : unmanaged, IEquatable<T>
        {
            // Tiled rasters are read tile by tile as stored. They skip resampling, and the
            // small-raster shortcut never applies to them.
            if (raster is TiledRaster<T> tr)
            {
                TileOperations.ProcessTiles(tr.TileProvider, desiredExtent, clipTilesToDesiredExtent,
                    (int i, RasterDefinition rd, T[] buf) => processAction(rd, buf), intent);
                return;
            }

            var def = raster.RasterDefinition.GetSubRaster(desiredExtent, PixelRangeOptions.PartialPixelCovered);
            // A null definition means desiredExtent does not overlap the raster, so there is
            // nothing to process.
            if (def == null)
                return;

            // small enough to handle at once
            if (def.CellCount <= 1024 * 1024)
            {
                processAction(def, raster.Resample(new ResampleArgs(def)));
                return;
            }

            // else subdivide and handle each piece
            if (intent == ParallelizationIntent.ParallelIfSupported)
            {
                // Parallel work uses smaller 256-wide tiles than the 1024 serial path, which gives
                // more pieces to spread across threads.
                var defs = def.SplitIntoTiles(256);
                // Each thread reuses one buffer sized to the first tile. Resample takes it by ref,
                // so a larger tile can swap in a new array for that call only.
                var tlBuffers = new ThreadLocal<T[]>(() => new T[defs.First().CellCount]);
                // Starts at -1 so the first Interlocked.Increment yields 0. Every iteration claims
                // a distinct tile index no matter which loop index Parallel.For passes in.
                int tIdx = -1;
                System.Threading.Tasks.Parallel.For(0, defs.Count, Utility.Parallel.GetReasonableParallelOptions(), threadIdx =>
                {
                    var squareDef = defs[Interlocked.Increment(ref tIdx)];
                    var buf = tlBuffers.Value;
                    // If we want to completely clip a layer to some arbitrary extent, this is necessary, bc the upper left of squares can overflow the desiredExtent.
                    // For instance, if a vector layer is going to be overlayed using some additive transparency, having the overlapping area "bloom" with every "tile" is not desireable.
                    if (clipTilesToDesiredExtent && !desiredExtent.Contains(squareDef.CellCenterExtent()))
                        squareDef = squareDef.GetSubRaster(desiredExtent, PixelRangeOptions.CenterPixelCovered);

                    raster.Resample(new ResampleArgs(squareDef), ref buf);
                    processAction(squareDef, buf);
                });
            }
            else
            {
                var defs = def.SplitIntoTiles(1024);
                T[] buf = null;
                for (int i = 0; i < defs.Count; ++i)
                {
                    var squareDef = defs[i];
                    if (clipTilesToDesiredExtent && !desiredExtent.Contains(squareDef.CellCenterExtent()))
                        squareDef = squareDef.GetSubRaster(desiredExtent, PixelRangeOptions.CenterPixelCovered);

                    raster.Resample(new ResampleArgs(squareDef), ref buf);
                    processAction(squareDef, buf);
                }
            }
        }

        public static void ProcessTiles<T>(ITileProvider<T> itr, Extent desiredExtent, bool clipTilesToDesiredExtent, Action<int, RasterDefinition, T[]> processAction,  ParallelizationIntent intent = ParallelizationIntent.Serial) where T : struct, IEquatable<T>
        {
            var worldTileDef = itr.TiledRasterDefinition;
            var desiredRange = worldTileDef.GetPixelRange(desiredExtent, PixelRangeOptions.PartialPixelCovered);
            var tilesNeeded = desiredRange.Select(px => worldTileDef.CellIndex(px)).ToArray();
            if (tilesNeeded.Length == 0)
                return;

            var firstTile = itr.GetTileRasterDefinition(0);
            if (intent == ParallelizationIntent.ParallelIfSupported && itr.CanReadTilesInParallel && Constants.DEBUG_SERIALIZE_READS == false)
            {
                // Per-thread buffers are sized from tile 0, on the assumption that it is as large
                // as any other tile.
                var tlBuffers = new ThreadLocal<T[]>(() => new T[firstTile.CellCount]);
                int tIdx = -1;
                System.Threading.Tasks.Parallel.For(0, tilesNeeded.Length, Utility.Parallel.GetReasonableParallelOptions(), threadIdx =>
                {
                    var tileIdx = tilesNeeded[Interlocked.Increment(ref tIdx)];
                    var buf = tlBuffers.Value;

                    processTile(tileIdx, buf);
                });
            }
            else
            {
                T[] buf = null;
                for (int i = 0; i < tilesNeeded.Length; ++i)
                {
                    var tileIdx = tilesNeeded[i];
                    processTile(tileIdx, buf);
                }
            }


            void processTile(int tIdx, T[] buf)
            {
                // buf is a by-value parameter here, so when ReadTile reallocates through ref, the
                // new array is not seen by the caller's loop. In serial mode every tile starts
                // from null.
                itr.ReadTile(tIdx, ref buf);
                var tileRd = itr.GetTileRasterDefinition(tIdx);
                // Only tiles whose cell centres are not all inside desiredExtent get cropped. The
                // crop takes partially covered pixels and copies them into a new array, so the
                // cached buffer is left unchanged.
                if (clipTilesToDesiredExtent && !desiredExtent.Contains(tileRd.CellCenterExtent()))
                {
                    var subDef = tileRd.GetSubRaster(desiredExtent, PixelRangeOptions.PartialPixelCovered);
                    T[] temp = new T[subDef.CellCount];
                    RasterOperations.Resample_Nearest(tileRd, buf, subDef, temp, default);

                    tileRd = subDef;
                    buf = temp;
                }
                processAction(tIdx, tileRd, buf);
            }
        }


        /// <summary>
        /// Takes in a raster def that is presumed to cover the overall extent of all tiles and is in the same "scheme" as the tile set.
        /// Each tile in the range is handed to the execute operation together with its 8-connected neighbors.
        /// Neighbors outside the raster or outside the limiter are passed as null.
        /// </summary>
        public static void ProcessWindowed<T>(RasterDefinition tileRasterDef, PixelRange range, int suggestedMaxTilesInMemory, Func<int, RasterData<T>> readOp, Action<int, TileWithNeighbors<T>> executeOp, PixelRange? limiter = null) where T : struct, IEquatable<T>
        {
            // Validates only the core range; the ±1 buffer cells around it are checked per pixel
            // in ReadIfInBounds.
            if (tileRasterDef.IsValidRange(range) == false)
                throw new Exception("Bad tile range.");

            Dictionary<Pixel, RasterData<T>> cache = new Dictionary<Pixel, RasterData<T>>();

            if (limiter == null)
                limiter = tileRasterDef.FullRange();

            
            Action<Pixel> ReadIfInBounds = px =>
            {
                // Eliminate all tile requests that will be handled in a different "serialization job".
                // Typically limiter won't be specified in great detail, but serves to process a right strip or an under strip.
                if (tileRasterDef.InBounds(px) && limiter.Value.InRange(px))
                    cache[px] = readOp(tileRasterDef.CellIndex(px));
                else
                    cache[px] = null;
            };

            Action<Pixel> ExecuteHelper = px =>
            {
                executeOp(tileRasterDef.CellIndex(px), new TileWithNeighbors<T>
                {
                    UpperLeft = cache[px.UpperLeft()],
                    Top = cache[px.Top()],
                    UpperRight = cache[px.UpperRight()],
                    Left = cache[px.Left()],
                    Center = cache[px],
                    Right = cache[px.Right()],
                    LowerLeft = cache[px.LowerLeft()],
                    Bottom = cache[px.Bottom()],
                    LowerRight = cache[px.LowerRight()],
                });
            };


            // Two strips' worth of tiles must fit for a direction to count as fitting, e.g. 10
            // columns needs at least 20 tiles.
            bool horizontalFits = suggestedMaxTilesInMemory >= 2 * range.ColCount;
            bool verticalFits = suggestedMaxTilesInMemory >= 2 * range.RowCount;

            // Forced on, so the row-major strip path is never taken and every window runs row by
            // row across the full width, whatever suggestedMaxTilesInMemory is.
            horizontalFits = true;

            // get a row-major working vertical strip that will run one tile width plus a buffer tile thick the length of the whole image.
            bool verticalRowMajor = (horizontalFits == false && verticalFits == true);

            // Strips run the height of the whole image, one column at a time.
            Action<PixelRange> rowMajorOp = pr =>
            {
                for (int rowIdx = pr.MinRow - 1; rowIdx <= pr.MaxRow + 1; rowIdx++)
                {
                    int leftBufferCol = pr.MinCol - 1;
                    int contentCol = pr.MinCol;

                    Pixel pxRS = new Pixel(rowIdx, leftBufferCol);
                    Pixel pxRC = new Pixel(rowIdx, contentCol);
                    ReadIfInBounds(pxRC);
                    ReadIfInBounds(pxRS);
                }

                for (int colTileIdx = pr.MinCol; colTileIdx <= pr.MaxCol; colTileIdx++)
                {

                    // Prime the top buffer of the next column
                    ReadIfInBounds(new Pixel(pr.MinRow - 1, colTileIdx + 1));

                    // Force evaluation for easy reference below.
                    ReadIfInBounds(new Pixel(pr.MinRow, colTileIdx + 1));



                    // Process these out "regularly", i.e. knowing there will be a right buffer and an under buffer - unless we're at the end of the read range.
                    for (int r = pr.MinRow; r <= pr.MaxRow; r++)
                    {
                        Pixel curr = new Pixel(r, colTileIdx);
                        var brBuffer = curr.LowerRight();
                        // Once this tile has run, no later tile in the sweep needs its upper-left
                        // neighbour, so that entry can be dropped. Entries on the last rows and
                        // buffer cells are not removed and stay in the cache until the method
                        // returns.
                        var freeThisTime = curr.UpperLeft();

                        // The lower-right neighbour is the only one not yet cached; the others
                        // were loaded by the priming loop or by earlier iterations. Reading it
                        // before ExecuteHelper keeps every dictionary lookup there from throwing a
                        // missing-key exception.
                        ReadIfInBounds(brBuffer);
                        ExecuteHelper(curr);

                        // Free up the old cache entry.
                        cache.Remove(freeThisTime);
                    }
                }
            };

            // Strips run the width of the whole image, one row at a time.
            Action<PixelRange> colMajorOp = pr =>
            {
                // Primes the top buffer row and the first content row, one tile wider on each
                // side, so the first row's neighbours are cached before any tile runs.
                for (int colIdx = pr.MinCol - 1; colIdx <= pr.MaxCol + 1; colIdx++)
                {
                    int topBufferRow = pr.MinRow - 1;
                    int contentRow = pr.MinRow;

                    Pixel pxRS = new Pixel(contentRow, colIdx);
                    Pixel pxRC = new Pixel(topBufferRow, colIdx);
                    ReadIfInBounds(pxRS);
                    ReadIfInBounds(pxRC);
                }

                for (int rowTileIdx = pr.MinRow; rowTileIdx <= pr.MaxRow; rowTileIdx++)
                {

                    // Prime the left buffer of the next row
                    ReadIfInBounds(new Pixel(rowTileIdx + 1, pr.MinCol - 1));

                    // Force evaluation for easy reference below.
                    ReadIfInBounds(new Pixel(rowTileIdx + 1, pr.MinCol));



                    // Process these out "regularly", i.e. knowing there will be a right buffer and an under buffer - unless we're at the end of the read range.
                    for (int c = pr.MinCol; c <= pr.MaxCol; c++)
                    {
                        Pixel curr = new Pixel(rowTileIdx, c);
                        var brBuffer = curr.LowerRight();
                        // Same freeing rule as the column sweep: after curr runs, its upper-left
                        // tile has no remaining user in this row or the next one.
                        var freeThisTime = curr.UpperLeft();

                        // Loaded before ExecuteHelper so all nine dictionary keys exist.
                        // Out-of-bounds or out-of-limiter cells are stored as null rather than
                        // left absent.
                        ReadIfInBounds(brBuffer);
                        ExecuteHelper(curr);

                        // Free up the old cache entry.
                        cache.Remove(freeThisTime);
                    }
                }
            };


            if (verticalRowMajor)
            {
                if (verticalFits)
                    rowMajorOp(range);
            }
            else if (horizontalFits)
            {
                colMajorOp(range);
            }
        }


        /// <summary>
        /// External user routine
        /// </summary>
        public static void ProcessWindowed<T>(RasterDefinition tileRasterDef, Extent actualExt, double bufferRadius, int suggestedMaxTilesInMemory, Func<int, RasterData<T>> readOp, Action<int, TileWithNeighbors<T>> executeOp) where T : struct, IEquatable<T>
        {
            var actRange = tileRasterDef.GetPixelRange(actualExt, PixelRangeOptions.PartialPixelCovered);
            // buffer limiter
            var limiter = tileRasterDef.GetPixelRange(actualExt.Extend(bufferRadius), PixelRangeOptions.PartialPixelCovered);

            // An empty range on either side means there is nothing to process, so the method stops
            // before the core overload would throw on a bad range.
            if (actRange.IsNull() || limiter.IsNull())
                return;

            // let other (tedius) region verifications occur in the "core", if allowed.
            ProcessWindowed(tileRasterDef, actRange, suggestedMaxTilesInMemory, readOp, executeOp, limiter);
        }


        public static void GetRange<T>(ITileProvider<T> itr, PixelRange range, ref T[] data,  ParallelizationIntent intent = ParallelizationIntent.Serial) where T : struct
        {
            if (range.IsNull())
                return;

            // Grows data to at least the range's cell count. Cells no tile covers keep whatever
            // they held before.
            Utility.Buffers.EnsureArraySize(ref data, range.CellCount);

            var requestRaster = itr.RasterDefinition.GetSubRaster(range);
            var requestExt = requestRaster.Extent;
            var tileDef = itr.TiledRasterDefinition;
            
            // Partial-pixel coverage picks every tile that overlaps the request extent.
            // CopyTo then writes each tile's overlap with requestRaster into data.
            var tileRange = tileDef.GetPixelRange(requestExt, PixelRangeOptions.PartialPixelCovered);
            var tilesNeeded = tileRange.Select(px => tileDef.CellIndex(px)).ToArray();
            if (tilesNeeded.Length == 0)
                return;

            var tileCellCount = itr.TileSize * itr.TileSize;
            if (intent == ParallelizationIntent.ParallelIfSupported && itr.CanReadTilesInParallel)
            {
                var tlBuffers = new ThreadLocal<T[]>(() => new T[tileCellCount]);
                int tIdx = -1;
                // A copy of the ref parameter so the lambda can capture it; ref parameters cannot
                // be captured. Tiles write to disjoint cells of the same array.
                var localData = data;
                System.Threading.Tasks.Parallel.For(0, tilesNeeded.Length, Utility.Parallel.GetReasonableParallelOptions(), threadIdx =>
                {
                    var tileIdx = tilesNeeded[Interlocked.Increment(ref tIdx)];
                    var buf = tlBuffers.Value;

                    itr.ReadTile(tileIdx, ref buf);
                    RasterOperations.CopyTo(new RasterDefinition(tileDef.CellExtent(tileIdx), itr.TileSize, itr.TileSize), buf, requestRaster, localData);
                });
            }
            else
            {
                T[] buf = null;
                for (int i=0;i<tilesNeeded.Length;++i)
                {
                    var tileIdx = tilesNeeded[i];

                    itr.ReadTile(tileIdx, ref buf);
                    var tileRd = itr.GetTileRasterDefinition(tileIdx);
                    RasterOperations.CopyTo(tileRd, buf, requestRaster, data);
                }
            }
        }
    }
}
