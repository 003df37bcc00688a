using System;
using System.Collections.Generic;
using Geospatial.Vectors;
using Geospatial.Transformers;
using System.Threading.Tasks;
using System.Threading;
namespace Geospatial.Rasters
{
    public static class RasterOperations
    {

        /// <summary>
        /// Each branch forwards to the typed overload and assigns destData back, since that
        /// overload may allocate a new buffer. Types other than float, double, int and byte throw.
        /// </summary>
        public static void Resample<T>(RasterDefinition sourceRaster, T[] sourceData, ResampleArgs args, ref T[] destData, T noDataValue) where T: struct,IEquatable<T>
        {
            var type = typeof(T);
            if (type == typeof(float))
            {
                var temp = destData as float[];
                Resample(sourceRaster, sourceData as float[], args, ref temp, Convert.ToSingle(noDataValue));
                destData = temp as T[];
            }
            else if (type == typeof(double))
            {
                var temp = destData as double[];
                Resample(sourceRaster, sourceData as double[], args, ref temp, Convert.ToDouble(noDataValue));
                destData = temp as T[];
            }
            else if (typeof(T) == typeof(int))
            {
                var temp = destData as int[];
                Resample(sourceRaster, sourceData as int[], args, ref temp, Convert.ToInt32(noDataValue));
                destData = temp as T[];
            }
            else if (typeof(T) == typeof(byte))
            {
                var temp = destData as byte[];
                Resample(sourceRaster, sourceData as byte[], args, ref temp, Convert.ToByte(noDataValue));
                destData = temp as T[];
            }
            else
            {
                throw new NotImplementedException();
            }
        }

        public static void ComputeSlopes(RasterDefinition sourceRaster, float[] data, ref float[] destData)
        {
            if (destData == null || destData.Length != sourceRaster.CellCount)
            {
                destData = new float[sourceRaster.CellCount];
            }
            for (int r = 0; r < sourceRaster.Rows; r++)
            {
                for (int c = 0; c < sourceRaster.Cols; c++)
                {

                }
            }
        }

        public static void Resample<T>(TileWithNeighbors<T> sourceRaster, ResampleArgs args, ref T[] destData, T noDataValue) where T : struct, IEquatable<T>
        {
            var type = typeof(T);
            if (type == typeof(float))
            {
                var temp = destData as float[];
                Resample(sourceRaster as TileWithNeighbors<float>, args, ref temp, Convert.ToSingle(noDataValue));
                destData = temp as T[];
            }
            else if (type == typeof(double))
            {
                // Double, int and byte tiles have no typed overload here.
                throw new NotImplementedException();
            }
            else if (typeof(T) == typeof(int))
            {
                throw new NotImplementedException();
            }
            else if (typeof(T) == typeof(byte))
            {
                throw new NotImplementedException();
            }
            else
            {
                throw new NotImplementedException();
            }
        }
        public static void Resample<T>(RasterData<T> rasterData, ResampleArgs args, ref T[] destData, T noDataValue) where T : struct, IEquatable<T>
        {
            Resample(rasterData.Raster, rasterData.Data, args, ref destData, noDataValue);
        }

        /// <summary>
        /// Resamples a source Raster to a destination raster, using the resample arguments <paramref name="args"/>. 
        /// </summary>
        /// <param name="sourceRaster">The raster data is being resampled from.</param>
        /// <param name="sourceData">The data buffer to resample from. This buffer must contain (sourceRaster.CellCount) floats.</param>
        /// <param name="args">The resample operation settings (target registration, intrerpolation mode, validity masks)</param>
        /// <param name="destData">The buffer to place the resampled data into. This buffer must either be null or contain (args.Raster.CellCount) floats. It will be allocated if needed. </param>
        public static void Resample(RasterDefinition sourceRaster, float[] sourceData, ResampleArgs args, ref float[] destData, float noDataValue)
        {
            // The buffer is ensured first because CopyToInternal throws on a null or wrongly sized
            // destination.
            args.EnsureBuffer(ref destData, noDataValue);

            // Registered grids are copied cell for cell, and the interpolation mode is ignored.
            if (sourceRaster.IsRegistered(args.Raster))
            {
                CopyToInternal(sourceRaster, sourceData, PixelRange.NullRange,
                        args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Nearest)
            {
                Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
            }
            else if (args.Mode == InterpolationMode.Linear)
            {
                Resample_RenderBlocks(sourceRaster, sourceData, args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Smooth)
            {
                throw new NotImplementedException();
            }
            else if (args.Mode == InterpolationMode.Hybrid)
            {
                // Hybrid uses nearest when the source cells are finer than the destination cells,
                // and bilinear otherwise.
                if (sourceRaster.CellSize < (args.Raster.CellSize * 1))
                {
                    Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
                }
                else
                {
                    Resample_RenderBlocks(sourceRaster, sourceData, args.Raster, destData);
                }
            }
            else
            {
                throw new NotImplementedException();
            }
        }

        public static void Resample(TileWithNeighbors<float> sourceData, ResampleArgs args, ref float[] destData, float noDataValue)
        {
            // The buffer is ensured first because CopyToInternal requires a preallocated
            // destination.
            args.EnsureBuffer(ref destData, noDataValue);

            if (sourceData.Center.Raster.IsRegistered(args.Raster))
            {
                CopyToInternal(sourceData.Center.Raster, sourceData.Center.Data, PixelRange.NullRange,
                        args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Nearest)
            {
                Resample_Nearest(sourceData.Center, args.Raster, destData, noDataValue);
            }
            else if (args.Mode == InterpolationMode.Linear)
            {
                Resample_RenderBlocks(sourceData, args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Smooth)
            {
                throw new NotImplementedException();
            }
            else if (args.Mode == InterpolationMode.Hybrid)
            {
                throw new NotImplementedException();
            }
            else
            {
                throw new NotImplementedException();
            }
        }


        public static void Resample(RasterDefinition sourceRaster, double[] sourceData, ResampleArgs args, ref double[] destData, double noDataValue)
        {
            // The buffer is ensured first because CopyToInternal requires a preallocated
            // destination.
            args.EnsureBuffer(ref destData, noDataValue);
            if (sourceRaster.IsRegistered(args.Raster))
            {
                CopyToInternal(sourceRaster, sourceData, PixelRange.NullRange,
                        args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Nearest)
            {
                Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
            }
            else if (args.Mode == InterpolationMode.Linear)
            {
                Resample_RenderBlocks(sourceRaster, sourceData, args.Raster, destData);
            }
            else if (args.Mode == InterpolationMode.Smooth)
            {
                throw new NotImplementedException();
            }
            else if (args.Mode == InterpolationMode.Hybrid)
            {
                // Hybrid uses nearest for finer source cells and bilinear otherwise.
                if (sourceRaster.CellSize < (args.Raster.CellSize * 1))
                {
                    Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
                }
                else
                {
                    Resample_RenderBlocks(sourceRaster, sourceData, args.Raster, destData);
                }
            }
            else
            {
                throw new NotImplementedException();
            }
        }

        public static void Resample(RasterDefinition sourceRaster, int[] sourceData, ResampleArgs args, ref int[] destData, int noDataValue)
        {
            args.EnsureBuffer(ref destData, noDataValue);

            // Integer grids always use nearest neighbour, whatever args.Mode or registration.
            Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
        }

        public static void Resample(RasterDefinition sourceRaster, byte[] sourceData, ResampleArgs args, ref byte[] destData, byte noDataValue)
        {
            args.EnsureBuffer(ref destData, noDataValue);
            // Byte grids always use nearest neighbour, whatever args.Mode or registration.
            Resample_Nearest(sourceRaster, sourceData, args.Raster, destData, noDataValue);
        }


        public static void Resample(RasterDefinition sourceRaster, float[] sourceData, ResampleArgs args, ref float[] destData)
        {
            // -9999 is the no-data sentinel also hard-coded in ResampleOverview, Interpolate and
            // SamplePoints.
            Resample(sourceRaster, sourceData, args, ref destData, -9999f);

        }

        public static void Resample(RasterDefinition sourceRaster, double[] sourceData, ResampleArgs args, ref double[] destData)
        {
            Resample(sourceRaster, sourceData, args, ref destData, -9999d);
        }

        /// <summary>
        /// Resamples a source Raster <paramref name="sourceRaster"/> to a destination raster <paramref name="destRaster"/>, using the nearest neighbor algorithm.
        /// </summary>
        /// <remarks>
        /// <para>This function converts data from one resolution to another by using an input value at each output pixel center, with no averaging.</para>
        /// <para>Note that this algorithm can throw away differences near raster boundaries due to source/dest pixel alignment. If this is important to your use case,
        /// please contact the developers. It could be implemented using a buffer or another variant of the resample function.</para>
        /// </remarks>
        /// <param name="sourceRaster">The raster data is being resampled from.</param>
        /// <param name="sourceData">The data buffer to resample from. This buffer must contain (sourceRaster.CellCount) floats.</param>
        /// <param name="destRaster">The raster to resample data to.</param>
        /// <param name="destData">The buffer to place the resampled data into. This buffer must contain (destRaster.CellCount) floats.</param>
        public static void Resample_Nearest<T>(RasterDefinition sourceRaster, T[] sourceData, RasterDefinition destRaster, T[] destData,
            T NDV) where T:struct,IEquatable<T>
        {

            // Now, our fast algorithm. 
            // First, compute the mapping of the rectangle of P2 onto P1 via this transformer. 
            PixelRange destRange = destRaster.GetPixelRange(sourceRaster, PixelRangeOptions.CenterPixelCovered);
            if (destRange.IsNull()) { return; } // not intersecting.

            double destCellSize = destRaster.CellSize;
            double sourceCellSize = sourceRaster.CellSize;
            double destULX = destRaster.MinX + (.5 * destCellSize);
            double destULY = destRaster.MaxY - (.5 * destCellSize);

            double sourceULX = sourceRaster.MinX;
            double sourceULY = sourceRaster.MaxY;
            int sourceCols = sourceRaster.Cols;
            for (int r = destRange.MinRow; r <= destRange.MaxRow; r++)
            {
                // destIdx is row-major with row 0 at MaxY, and advances once per column in step
                // with c.
                int destIdx = destRaster.Cols * r + destRange.MinCol;
                double destLat = destULY - (destCellSize * r);

                // Row index is floored from the distance below the source top. Max(…, 0) clamps
                // centres above the top edge to row 0. The bottom relies on destRange holding only
                // covered centres.
                int rowCalc = (int)(Math.Floor(Math.Max(sourceULY - destLat, 0) / sourceCellSize)) * sourceCols;

                for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
                {
                    // compute the location in Raster A
                    int sourceColB = (int)(Math.Floor((destULX + (destCellSize * c) - sourceULX) / sourceCellSize));
                    // Column is clamped into [0, sourceCols-1] so a centre lying on the left or
                    // right edge still maps to an edge cell.
                    if (sourceColB >= sourceCols) { sourceColB = sourceCols - 1; }
                    if (sourceColB < 0) { sourceColB = 0; }

                    int sourceIdxB = rowCalc + sourceColB;

                    var sourceValue = sourceData[sourceIdxB];
                    // No-data source cells are not written, so the destination keeps whatever
                    // value it held there.
                    if (!sourceValue.Equals(NDV))
                    {
                        destData[destIdx] = sourceValue;
                    }
                    destIdx += 1;
                }
            }
        }

        /// <summary>
        /// Resamples a source Raster <paramref name="sourceRaster"/> to a destination raster <paramref name="destRaster"/>, using the nearest neighbor algorithm.
        /// </summary>
        /// <remarks>
        /// <para>This function converts data from one resolution to another by using an input value at each output pixel center, with no averaging.</para>
        /// <para>Note that this algorithm can throw away differences near raster boundaries due to source/dest pixel alignment. If this is important to your use case,
        /// please contact the developers. It could be implemented using a buffer or another variant of the resample function.</para>
        /// </remarks>
        /// <param name="sourceRaster">The raster data is being resampled from.</param>
        /// <param name="sourceData">The data buffer to resample from. This buffer must contain (sourceRaster.CellCount) values.</param>
        /// <param name="destRaster">The raster to resample data to.</param>
        /// <param name="destData">The buffer to place the resampled data into. This buffer must contain (destRaster.CellCount) values.</param>
        public unsafe static void Resample_Nearest<T>(RasterDefinition sourceRaster, T* sourceData, RasterDefinition destRaster, T* destData,
            T NDV) where T:unmanaged
        {

            // Now, our fast algorithm. 
            // First, compute the mapping of the rectangle of P2 onto P1 via this transformer. 
            PixelRange destRange = destRaster.GetPixelRange(sourceRaster, PixelRangeOptions.CenterPixelCovered);
            if (destRange.IsNull()) { return; } // not intersecting.

            double destCellSize = destRaster.CellSize;
            double sourceCellSize = sourceRaster.CellSize;
            double destULX = destRaster.MinX + (.5 * destCellSize);
            double destULY = destRaster.MaxY - (.5 * destCellSize);

            double sourceULX = sourceRaster.MinX;
            double sourceULY = sourceRaster.MaxY;
            int sourceCols = sourceRaster.Cols;
            for (int r = destRange.MinRow; r <= destRange.MaxRow; r++)
            {
                int destIdx = destRaster.Cols * r + destRange.MinCol;
                double destLat = destULY - (destCellSize * r);

                // Row index is floored from the distance below the source top, with centres above
                // the edge clamped to row 0.
                int rowCalc = (int)(Math.Floor(Math.Max(sourceULY - destLat, 0) / sourceCellSize)) * sourceCols;

                for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
                {
                    // compute the location in Raster A
                    int sourceColB = (int)(Math.Floor((destULX + (destCellSize * c) - sourceULX) / sourceCellSize));
                    // Column is clamped into [0, sourceCols-1] so edge centres map to edge cells.
                    if (sourceColB >= sourceCols) { sourceColB = sourceCols - 1; }
                    if (sourceColB < 0) { sourceColB = 0; }

                    int sourceIdxB = rowCalc + sourceColB;

                    T sourceValue = sourceData[sourceIdxB];
                    // No-data source cells are not written, so the destination keeps its prior
                    // value.
                    if (!sourceValue.Equals(NDV))
                    {
                        destData[destIdx] = sourceValue;
                    }
                    destIdx += 1;
                }
            }
        }
        /// <summary>
        /// Resamples the raster data <paramref name="sourceData"/> to a destination raster <paramref name="destRaster"/>, using the nearest neighbor algorithm.
        /// </summary>
        /// <remarks>
        /// <para>This function converts data from one resolution to another by using an input value at each output pixel center, with no averaging.</para>
        /// </remarks>
        /// <param name="sourceData">The raster and data buffer to resample from.</param>
        /// <param name="destRaster">The raster to resample data to.</param>
        /// <param name="destData">The buffer to place the resampled data into. This buffer must contain (destRaster.CellCount) values.</param>
        internal static void Resample_Nearest<T>(RasterData<T> sourceData, RasterDefinition destRaster, T[] destData, T NDV) where T:unmanaged,IEquatable<T>
        {
            Resample_Nearest(sourceData.Raster, sourceData.Data, destRaster, destData, NDV);
        }
        private static void Resample_RenderBlocks(RasterDefinition sourceRaster, float[] sourceData, RasterDefinition destRaster, float[] destData)
        {
            var sourceRb = new RenderBlock(sourceRaster, sourceData);
            Resample_RenderBlocks(sourceRb, destRaster, destData);
        }

        private static void Resample_RenderBlocks(TileWithNeighbors<float> neighbors, RasterDefinition destRaster, float[] destData)
        {
            var sourceRb = new RenderBlock(neighbors);
            Resample_RenderBlocks(sourceRb, destRaster, destData);
        }

        private static void Resample_RenderBlocks(RenderBlock rb, RasterDefinition destRaster, float[] destData)
        {
            // Ranges and indices below are computed against the render block's raster definition,
            // not the caller's source raster.
            var sourceRaster = rb.GetRenderBlockRasterDefinition();
            // Now, our fast algorithm. 
            // First, compute the mapping of the rectangle of P2 onto P1 via this transformer. 
            PixelRange destRange = destRaster.GetPixelRange(sourceRaster, PixelRangeOptions.CenterPixelCovered);
            if (destRange.IsNull()) { return; } // not intersecting.

            // First, pre-compute the column sample locatoins.
            double firstDestLon = destRaster.CellCenterX(destRange.MinCol);
            double firstDestLat = destRaster.CellCenterY(destRange.MinRow);

            double currentDestLon = firstDestLon;
            double currentDestLat = firstDestLat;
            double destCellSize = destRaster.CellSize;

            // A source column depends only on the destination column, so it is computed once per
            // column instead of once per cell.
            var sourceColCache = new int[destRange.ColCount];
            for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
            {
                sourceColCache[c - destRange.MinCol] = sourceRaster.Col(destRaster.CellCenterX(c));
            }



            for (int r = destRange.MinRow; r <= destRange.MaxRow; r++)
            {
                int sourceRowB = sourceRaster.Row(currentDestLat);
                int destRowOffset = destRaster.Cols * r;

                // compute row influences and col influences
                // See:
                // https://en.wikipedia.org/wiki/Bilinear_interpolation#On_the_unit_square
                double rowCoordinateD = sourceRaster.FractionalRow(currentDestLat);
                // Only the fractional offset inside the source cell is kept, e.g. a fractional row
                // of 12.37 gives 0.37 as the bilinear weight.
                float rowCoordinate = (float)(rowCoordinateD - Math.Truncate(rowCoordinateD));

                for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
                {
                    int sourceColB = sourceColCache[c - destRange.MinCol];
                    // When SetPixel rejects the cell, the destination cell is left unchanged. The
                    // longitude is still advanced to stay in step with c.
                    if (!rb.SetPixel(sourceRowB, sourceColB))
                    {
                        // invalid value
                        currentDestLon += destCellSize;
                        continue;
                    }

                    double colCoordinateD = sourceRaster.FractionalCol(currentDestLon);

                    float colCoordinate = (float)(colCoordinateD - Math.Truncate(colCoordinateD));

                    destData[destRowOffset + c] = rb.Interpolate(colCoordinate, rowCoordinate);

                    currentDestLon += destCellSize;
                }

                // Longitude restarts at the first column and latitude steps down one destination
                // cell, because rows run from MaxY downward.
                currentDestLon = firstDestLon;
                currentDestLat = currentDestLat - destCellSize;
            }

        }

        private static void Resample_RenderBlocks(RasterDefinition sourceRaster, double[] sourceData, RasterDefinition destRaster, double[] destData)
        {
            var sourceRb = new RenderBlockD(sourceRaster, sourceData);
            // As in the float version, indices are computed against the render block's raster
            // definition.
            var sourceRasterDef = sourceRb.GetRenderBlockRasterDefinition();
            // Now, our fast algorithm. 
            // First, compute the mapping of the rectangle of P2 onto P1 via this transformer. 
            PixelRange destRange = destRaster.GetPixelRange(sourceRasterDef, PixelRangeOptions.CenterPixelCovered);
            if (destRange.IsNull()) { return; } // not intersecting.

            // First, pre-compute the column sample locatoins.
            double firstDestLon = destRaster.CellCenterX(destRange.MinCol);
            double firstDestLat = destRaster.CellCenterY(destRange.MinRow);

            double currentDestLon = firstDestLon;
            double currentDestLat = firstDestLat;
            double destCellSize = destRaster.CellSize;

            var sourceColCache = new int[destRange.ColCount];
            for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
            {
                sourceColCache[c - destRange.MinCol] = sourceRasterDef.Col(destRaster.CellCenterX(c));
            }



            for (int r = destRange.MinRow; r <= destRange.MaxRow; r++)
            {
                int sourceRowB = sourceRasterDef.Row(currentDestLat);
                int destRowOffset = destRaster.Cols * r;

                // compute row influences and col influences
                // See:
                // https://en.wikipedia.org/wiki/Bilinear_interpolation#On_the_unit_square
                double rowCoordinateD = sourceRasterDef.FractionalRow(currentDestLat);
                // Only the fractional part inside the source cell is used as the row weight.
                float rowCoordinate = (float)(rowCoordinateD - Math.Truncate(rowCoordinateD));

                for (int c = destRange.MinCol; c <= destRange.MaxCol; c++)
                {
                    int sourceColB = sourceColCache[c - destRange.MinCol];
                    // A rejected cell leaves the destination unchanged while the longitude still
                    // advances.
                    if (!sourceRb.SetPixel(sourceRowB, sourceColB))
                    {
                        // invalid value
                        currentDestLon += destCellSize;
                        continue;
                    }

                    double colCoordinateD = sourceRasterDef.FractionalCol(currentDestLon);

                    float colCoordinate = (float)(colCoordinateD - Math.Truncate(colCoordinateD));

                    destData[destRowOffset + c] = sourceRb.Interpolate(colCoordinate, rowCoordinate);

                    currentDestLon += destCellSize;
                }

                currentDestLon = firstDestLon;
                currentDestLat = currentDestLat - destCellSize;
            }
        }



        /// <summary>
        /// Copies data a rectangular sets data from one array to another.
        /// </summary>
        /// <remarks>
        /// <para>This function is essentially a type-generic, more performant version of a mask-ed array assignment.
        /// For 2D arrays (rasters), we define another operation that is effectively a nearest-neighbor resampling.
        /// I experimented with SIMD within the overlap range, but perf was identical, and reording pointers makes for easier-to-read code.
        /// Also, note there's a big performance drop if this is run serially on very large arrays, but there is no speedup on multi-tasked version
        /// after 4 cores or so. Presumably, that's the read speed limit of this machine/mem subsystem. Hence we don't use Parallel.For here.</para>
        /// </remarks>
        public static void CopyTo<T>(RasterDefinition sourceRaster, T[] sourceData,
            RasterDefinition destRaster, T[] destData) where T:struct
        {
            CopyToInternal(sourceRaster, sourceData, PixelRange.NullRange,
                destRaster, destData);
        }

        /// <summary>The same copy into a block of memory; destination cells outside the overlap keep their values.</summary>
        public static void CopyTo<T>(RasterDefinition sourceRaster, T[] sourceData,
            RasterDefinition destRaster, Memory<T> destData) where T : struct
        {
            T[] dest = destData.ToArray();
            CopyTo(sourceRaster, sourceData, destRaster, dest);
            dest.CopyTo(destData);
        }

        /// <summary>
        /// Hands each tile of pyramid level `level` that meets desiredExtent to processAction
        /// (data, tile index, the tile's grid, its cells). A tile that cannot be read (ReadBlock
        /// false or throwing) is replaced by the tiles of the next coarser level covering it, and
        /// so on down the pyramid. With clipTilesToDesiredExtent a tile reaching past the extent
        /// is cut to the cells the extent touches. Tiles are handed over one at a time, whatever
        /// parIntent asks, because the actions write into one shared buffer.
        /// </summary>
        public static void ProcessTiles_FallbackToLowerRes<T, TData>(IPyramidTileProvider<T> src, int level, Extent desiredExtent,
            bool clipTilesToDesiredExtent, TData data, Action<TData, long, RasterDefinition, Memory<T>> processAction,
            Utility.ParallelizationIntent parIntent = Utility.ParallelizationIntent.Serial) where T : struct, IEquatable<T>
        {
            var levels = src.PyramidLevel;
            if (level < 0 || level >= levels.Length)
                return;
            var tp = levels[level];
            var worldTileDef = tp.TiledRasterDefinition;
            var range = worldTileDef.GetPixelRange(desiredExtent, PixelRangeOptions.PartialPixelCovered);
            if (range.IsNull())
                return;
            int tileCells = tp.TileSize * tp.TileSize;
            foreach (var px in range)
            {
                int tIdx = worldTileDef.CellIndex(px);
                var tileRd = worldTileDef.GetCellRasterDefinition(tIdx, tp.TileSize);
                T[] buf = new T[tileCells];
                bool ok;
                try { ok = tp.ReadBlock((long)tIdx, buf.AsMemory()); }
                catch (Exception) { ok = false; }
                if (!ok)
                {
                    var lost = tileRd.Extent.Intersection(desiredExtent);
                    if (lost.IsValid())
                        ProcessTiles_FallbackToLowerRes(src, level + 1, lost, clipTilesToDesiredExtent, data, processAction, parIntent);
                    continue;
                }
                if (clipTilesToDesiredExtent && !desiredExtent.Contains(tileRd.CellCenterExtent()))
                {
                    var subDef = tileRd.GetSubRaster(desiredExtent, PixelRangeOptions.PartialPixelCovered);
                    T[] temp = new T[subDef.CellCount];
                    Resample_Nearest(tileRd, buf, subDef, temp, default);
                    tileRd = subDef;
                    buf = temp;
                }
                processAction(data, tIdx, tileRd, buf);
            }
        }

        /// <summary>
        /// Sets to noData every cell of the grid whose centre lies outside validExtent, so a tile
        /// built from coarser or wider data keeps no values beyond the area that holds data.
        /// </summary>
        public static void PreserveRegion<T>(RasterDefinition raster, Memory<T> data, Extent validExtent, T noData)
        {
            var span = data.Span;
            for (int r = 0; r < raster.Rows; r++)
            {
                double y = raster.MaxY - (r + 0.5) * raster.CellSize;
                bool rowIn = y >= validExtent.MinY && y <= validExtent.MaxY;
                int o = r * raster.Cols;
                for (int c = 0; c < raster.Cols; c++)
                {
                    if (o + c >= span.Length) return;
                    double x = raster.MinX + (c + 0.5) * raster.CellSize;
                    if (!rowIn || x < validExtent.MinX || x > validExtent.MaxX)
                        span[o + c] = noData;
                }
            }
        }

        /// <summary>The same copy from and into blocks of memory.</summary>
        public static void CopyTo<T>(RasterDefinition sourceRaster, Memory<T> sourceData,
            RasterDefinition destRaster, Memory<T> destData) where T : struct
        {
            T[] src = System.Runtime.InteropServices.MemoryMarshal.TryGetArray<T>(sourceData, out var seg) && seg.Offset == 0 && seg.Count == seg.Array!.Length
                ? seg.Array : sourceData.ToArray();
            CopyTo(sourceRaster, src, destRaster, destData);
        }

        /// <summary>
        /// Memory form of Resample: the source cells are read from sourceData and the result is
        /// written into destData (args.Raster.CellCount cells).
        /// </summary>
        public static void Resample<T>(RasterDefinition sourceRaster, Memory<T> sourceData, ResampleArgs args, Memory<T> destData, T noDataValue) where T : struct, IEquatable<T>
        {
            T[] src = System.Runtime.InteropServices.MemoryMarshal.TryGetArray<T>(sourceData, out var seg) && seg.Offset == 0 && seg.Count == seg.Array!.Length
                ? seg.Array : sourceData.ToArray();
            // Seeded from destData, so cells the source does not reach keep their values when
            // args leaves the buffer uncleared.
            T[] dest = destData.Length == args.Raster.CellCount ? destData.ToArray() : null;
            Resample(sourceRaster, src, args, ref dest, noDataValue);
            dest.AsMemory(0, Math.Min(dest.Length, destData.Length)).CopyTo(destData);
        }

        public static void CopyTo(RasterDefinition sourceRaster, float[] sourceData, PixelRange sourceMask,
            RasterDefinition destRaster, float[] destData)
        {
            CopyToInternal(sourceRaster, sourceData, sourceMask,
                destRaster, destData);
        }

        private static void CopyToInternal<T>(RasterDefinition sourceRaster, T[] sourceData, PixelRange sourceMask,
            RasterDefinition destRaster, T[] destData) where T:struct
        {
            // The buffer is never allocated here; callers must size it to destRaster.CellCount
            // first.
            if (destData == null || destData.Length != destRaster.CellCount)
            {
                throw new ArgumentException("Destination buffer needs to be pre-allocated for this function to work");
            }

            // Buffer.BlockCopy works in bytes, so indices are scaled by the element size, e.g.
            // float index 1000 is byte offset 4000.
            int size = System.Runtime.InteropServices.Marshal.SizeOf<T>();
            PixelRange sourcePixels = sourceRaster.GetPixelRange(destRaster, PixelRangeOptions.CenterPixelCovered);
            Extent sourceExtent = sourceRaster.Extent;
            if (!sourceMask.IsNull())
            {
                sourcePixels = sourcePixels.Intersection(sourceMask);
                if (sourcePixels.IsNull())
                {
                    return;
                }
                // The extent is recomputed from the masked range so the destination range matches
                // the masked source cells.
                sourceExtent = sourceRaster.RangeExtent(sourcePixels);
            }
            PixelRange destPixels = destRaster.GetPixelRange(sourceExtent, PixelRangeOptions.CenterPixelCovered);

            if (destPixels.IsNull() || sourcePixels.IsNull()) { return; }



            // A size mismatch means the grids differ in cell size or alignment, so a one-to-one
            // cell copy is impossible.
            if (destPixels.RowCount != sourcePixels.RowCount || destPixels.ColCount != sourcePixels.ColCount)
            {
                throw new Exception("Error - rasters are not registered.");
            }
            int n = sourcePixels.RowCount;
            int colCount = sourcePixels.ColCount;
            // Rows of 8 or more cells use Buffer.BlockCopy, which accepts only arrays of primitive
            // element types. Narrower rows are copied element by element.
            if (colCount >= 8)
            {
                // do row-by-row copies using block copy
                for (int r = 0; r < n; r++)
                {
                    int r1 = sourcePixels.MinRow + r;
                    int r2 = destPixels.MinRow + r;

                    int idx1 = sourceRaster.CellIndex(r1, sourcePixels.MinCol);
                    int idx2 = destRaster.CellIndex(r2, destPixels.MinCol);
                    System.Buffer.BlockCopy(sourceData, (idx1 * size), destData, (idx2 * size), colCount * size);
                }
            }
            else
            {
                // dot by dot it is...
                for (int r = 0; r < n; r++)
                {
                    int r1 = sourcePixels.MinRow + r;
                    int r2 = destPixels.MinRow + r;

                    int idx1 = sourceRaster.CellIndex(r1, sourcePixels.MinCol);
                    int idx2 = destRaster.CellIndex(r2, destPixels.MinCol);
                    for (int c = 0; c < colCount; c++)
                    {
                        destData[idx2] = sourceData[idx1];
                        idx2 += 1;
                        idx1 += 1;
                    }
                }
            }
        }

        public static float[] ResampleOverview(RasterDefinition sourceRaster, float[] sourceData, int overviewLevel)
        {
            // each pixel is 2^n bigger.
            int powOfTwo = (int)(Math.Pow(2, overviewLevel));
            double newCellSize = sourceRaster.CellSize * powOfTwo;
            // Counts round down, so with 1001 rows at level 2 the result has 250 rows and the last
            // source row is dropped.
            int newRows = (int)Math.Floor(sourceRaster.Rows / (double)powOfTwo);
            int newCols = (int)Math.Floor(sourceRaster.Cols / (double)powOfTwo);
            var newBuffer = new float[newRows * newCols];
            // The overview keeps the source upper-left corner, so overview cells align with source
            // blocks.
            var newRaster = new RasterDefinition(sourceRaster.Extent.UpperLeft, newCellSize, newRows, newCols);
            for (int r = 0; r < newRows; r++)
            {
                for (int c = 0; c < newCols; c++)
                {
                    int newIdx = (r * newCols) + c;
                    // We need to take the mean of a block of pixels from [r2, c2]
                    float meanOfPixels = 0;
                    int validCells = 0;
                    int r2Base = r * powOfTwo;
                    int c2Base = c * powOfTwo;
                    for (int r3 = 0; r3 < powOfTwo; r3++)
                    {
                        int r2 = r3 + r2Base;
                        for (int c3 = 0; c3 < powOfTwo; c3++)
                        {
                            int c2 = c3 + c2Base;
                            int idx2 = (r2 * sourceRaster.Cols) + c2;
                            float value2 = sourceData[idx2];
                            // -9999 cells are excluded from the mean. A block holding only -9999
                            // stays -9999.
                            if (value2 != -9999f)
                            {
                                validCells++;
                                meanOfPixels += value2;
                            }
                        }

                    }
                    if (validCells == 0)
                    {
                        newBuffer[newIdx] = -9999f;
                    }
                    else
                    {
                        newBuffer[newIdx] = meanOfPixels / validCells;
                    }
                }
            }
            return newBuffer;
        }

        public static void Interpolate(RasterDefinition raster, float[] dataA, float fractionA, float[] dataB, float fractionB, ref float[] outData) 
        {
            if (dataA == null || (dataA.Length != raster.CellCount) || dataB == null || (dataB.Length != raster.CellCount))
            {
                throw new ArgumentException("all rasters must be non null and contain the same number of cells");
            }
            Utility.Buffers.EnsureArraySize(ref outData, raster.CellCount);

            // A zero weight copies the other grid whole, no-data cells included. The byte count is
            // Length * 4 because floats take 4 bytes.
            if (fractionA == 0) { Buffer.BlockCopy(dataB, 0, outData, 0, dataB.Length * 4); }
            else if (fractionB == 0) { Buffer.BlockCopy(dataA, 0, outData, 0, dataA.Length * 4); }
            else
            {
                // A ref parameter cannot be captured by a lambda, so the buffer is captured
                // through a local.
                var od = outData;
                Utility.Parallel.SmartFor(raster.CellCount, (start,end) => {
                    // SmartFor ranges are treated as inclusive of end.
                    for (int i=start;i<=end;i++)
                    {
                        var  a = dataA[i];
                        var b = dataB[i];
                        // Cells where either input is -9999 are not written and keep their
                        // previous outData value.
                        if (a != -9999f && b != -9999f)
                        {
                            // Weights are not normalised, e.g. 0.25 and 0.75 on 10 and 20 give
                            // 17.5.
                            od[i] = (a * fractionA) + (b * fractionB);
                        }
                    }
                }, 4000);
                
            }
        }

        public static void WarpImage(RasterDefinition sourceRaster, byte[] band0, byte[] band1, byte[] band2,
             RasterDefinition targetRaster, int[] targetPixels, byte targetAlpha, ISpatialTransformer targetToSourceTransformer)
        {
            // Pixels pack alpha in bits 24–31 and the three bands in bits 16–23, 8–15 and 0–7.
            // Target pixels with no source are left unwritten.
            int imgAlpha = targetAlpha << 24;
            Warp(sourceRaster, targetRaster, targetToSourceTransformer, (sn, tn) =>
            {
                targetPixels[tn] = imgAlpha | (band0[sn] << 16) | (band1[sn] << 8) | (band2[sn]);
            });
        }

        public static void WarpData<T>(RasterDefinition sourceRaster, T[] sourceData, RasterDefinition targetRaster, ref T[] targetData, ISpatialTransformer targetToSourceTransformer) where T: struct
        {
            if (targetData == null || targetData.Length != targetRaster.CellCount)
            {
                targetData = new T[targetRaster.CellCount];
            }
            // A ref parameter cannot be captured by a lambda, hence the local copy.
            var temp = targetData;
            Warp(sourceRaster, targetRaster, targetToSourceTransformer, (srcPx, targetPx) =>
            {
                temp[targetPx] = sourceData[srcPx];
            });
            
        }

        public static void WarpData<T>(RasterDefinition sourceRaster, IList<T[]> sourceData, RasterDefinition targetRaster, ref IList<T[]> targetData, ISpatialTransformer targetToSourceTransformer) where T : struct
        {
            if (targetData == null)
            {
                targetData = new List<T[]>(sourceData.Count);
            }

            // The list is grown or repaired so it has one correctly sized array per source band.
            // Extra entries beyond sourceData.Count are left untouched.
            for (int i=0;i< sourceData.Count;i++)
            {
                if (targetData.Count <= i)
                {
                    targetData.Add(new T[targetRaster.CellCount]);
                }
                else
                {
                    if (targetData[i] == null || targetData[i].Length != targetRaster.CellCount)
                        targetData[i] = new T[targetRaster.CellCount];
                }
            }

            var tmp = targetData;
            
            Warp(sourceRaster, targetRaster, targetToSourceTransformer, (srcPx, targetPx) =>
            {
                for (int i = 0; i < sourceData.Count; i++)
                {
                    tmp[i][targetPx] = sourceData[i][srcPx];
                }
            });

        }

        /// <summary>
        /// Copies each target cell from the source cell its centre maps onto (nearest cell, through
        /// targetToSourceTransformer). Target cells that map outside the source keep their values.
        /// </summary>
        public static void Warp<T>(RasterDefinition sourceRaster, Memory<T> sourceData, RasterDefinition targetRaster, Memory<T> targetData, ISpatialTransformer targetToSourceTransformer)
        {
            if (sourceData.Length < sourceRaster.CellCount)
                throw new ArgumentException("Source buffer is smaller than the source raster.", nameof(sourceData));
            if (targetData.Length < targetRaster.CellCount)
                throw new ArgumentException("Target buffer is smaller than the target raster.", nameof(targetData));
            Warp(sourceRaster, targetRaster, targetToSourceTransformer, (srcPx, targetPx) =>
            {
                targetData.Span[targetPx] = sourceData.Span[srcPx];
            });
        }

        /// <param name="payload">A function with parameters (index of current pixel in source data, index in target array) </param>
        public static void Warp(RasterDefinition sourceRaster, RasterDefinition targetRaster, 
            ISpatialTransformer targetToSourceTransformer, Action<int,int> payload)
        {
            // uses techniques from grid sample command line
            // Coefficient 8x8 is the magic that optimizes the 4 function evals needed for a polynomial transformer
            // to transform row-by-row rather than pixel-by-pixel for a raster class
            // I expent this could be extended to non-polynomial transformers by making additional coefficients.
            PolynomialTransformer.GetTransformCoefficientsPixelSpace(sourceRaster, targetRaster, targetToSourceTransformer, 
                out TransformCoefficient8x8 coefCol, out TransformCoefficient8x8 coefRow);


            // valid pixel rows and columns for test
            int sColMax = sourceRaster.Cols - 1;
            int sRowMax = sourceRaster.Rows - 1;
            // Rows run in parallel only above 100 cells and with more than one row. Payload may
            // then run concurrently for different target rows, but each targetPx is passed at most
            // once.
            if (targetRaster.CellCount > 100 && targetRaster.Rows > 1 && !Constants.DEBUG_SERIALIZE_READS)
            {
                Parallel.For(0, targetRaster.Rows, tr =>
                {
                    coefCol.RasterRowCoefficients(tr, out var a0, out var a1, out var a2);
                    coefRow.RasterRowCoefficients(tr, out var b0, out var b1, out var b2);
                    int targetPx = tr * targetRaster.Cols;
                    for (int tc = 0; tc < targetRaster.Cols; tc++)
                    {
                        // Sampling at tc + 0.5 evaluates the transform at the target cell centre
                        // in pixel space rather than at its left edge.
                        double col = tc + 0.5;

                        // The source column is a quadratic in the target column, a0 + a1*x +
                        // a2*x^2, in Horner form. For example, a0=10, a1=0.5, a2=0 at tc=3 gives
                        // x=3.5, 11.75, so source column 11.
                        int sc = (int)Math.Floor(a0 + (a1 + a2 * col) * col);
                        if (sc >= 0 && sc <= sColMax)
                        {
                            int sr = (int)Math.Floor(b0 + (b1 + b2 * col) * col);
                            if (sr >= 0 && sr <= sRowMax)
                            {

                                int sourcePx = sourceRaster.CellIndex(sr, sc);


                                payload(sourcePx, targetPx);
                            }
                        }
                        // targetPx advances for every column, including skipped ones, so it stays
                        // equal to tr * Cols + tc.
                        targetPx++;
                    }
                });
            }
            else
            {
                for (int tr = 0; tr < targetRaster.Rows; tr++)
                {
                    coefCol.RasterRowCoefficients(tr, out var a0, out var a1, out var a2);
                    coefRow.RasterRowCoefficients(tr, out var b0, out var b1, out var b2);
                    int targetPx = tr * targetRaster.Cols;
                    for (int tc = 0; tc < targetRaster.Cols; tc++)
                    {
                        double col = tc + 0.5;

                        int sc = (int)Math.Floor(a0 + (a1 + a2 * col) * col);
                        if (sc >= 0 && sc <= sColMax)
                        {
                            int sr = (int)Math.Floor(b0 + (b1 + b2 * col) * col);
                            if (sr >= 0 && sr <= sRowMax)
                            {

                                int sourcePx = sourceRaster.CellIndex(sr, sc);

                                payload(sourcePx, targetPx);
                            }
                        }
                        targetPx++;
                    }
                }
            }

        }

        /// <summary>
        /// A rough calculation to determine the scale ratio of the target raster to the input raster.
        /// This is used to resample source data in warp/grid sample operations
        /// </summary>
        static double GetWarpOversampleRatio(Extent destExtent, ISpatialTransformer targetToSourceTransformer)
        {
            // determine, roughly, by how much to oversample tiles persent in the target coord system to compute average projection deformation locally
            var corners = destExtent.Transform(targetToSourceTransformer, out Point[] transformedPoints);
            Polygon poly = new Polygon(transformedPoints);
            // The square root turns the area ratio into a linear scale factor, e.g. areas 400 and
            // 100 give 2. Abs keeps the ratio positive if the transformed ring reverses
            // orientation.
            double scaleRatio = Math.Sqrt(corners.Area / Math.Abs(poly.Area));
            return scaleRatio;
        }


        /// <summary>
        /// Examines <paramref name="source"/> on a tile-by-tile basis, and runs <paramref name="tileAction"/> on each resampled tile.
        /// </summary>
        /// <param name="source">Intended to be an IResample function that will resample from a 'zoomed out' version of this dataset</param>
        public static void WarpTiled<T>(IResample<T> source, ISpatialTransformer sourceToTargetTransformer, double outputCellSize, T noDataValue, Utility.ParallelizationIntent intent,
            Action<RasterDefinition, RasterDefinition, int, T[]> tileAction) where T:struct
        {
            // Determine which pixel range on the new grid is needed to sample all of the original tiles.
            // This could be optimized a lot -- doing so may require ISpatialTransformer/Extent Transform Refactoring
            var sourceExtent = source.ValidExtent;
            // this only provides integer multiples of the source cell size for now.
            // we could likely refine this.
            var reverseTransformer = sourceToTargetTransformer.GetInvertedTransformer();
            var targetAvailable = sourceExtent.Transform(sourceToTargetTransformer);

            double scaleRatio = GetWarpOversampleRatio(targetAvailable, reverseTransformer);

            // We want to resample to 'computeGridDefinitionIdeal' and then use a grid sample algo to warp to the target tile
            // Except, we don't need its precise bounds, less than 1/2 of a target cell should be fine.
            // the source raster is about twice as fine as what we want here, we need to reduce sample size

            // we will require a minimum tile size here and take larger tiles, buffering request sizes and byte arrays causes overhead

            int oversampleTileSize = (int)Math.Round(256 * scaleRatio);
            int targetPixelWidth = (int)(targetAvailable.Width / outputCellSize);
            int targetPixelHeight = (int)(targetAvailable.Height / outputCellSize);
            // The target extent is truncated to whole output cells from its upper-left corner, so
            // a fraction of a cell at the right and bottom is dropped.
            targetAvailable = new Extent(targetAvailable.UpperLeft, targetPixelWidth * outputCellSize, targetPixelHeight * outputCellSize);

            int fullTileCols = targetPixelWidth / 256;
            // Tile counts round up, e.g. 600 pixels gives 3 tile columns, the last reaching past
            // the available extent.
            if (targetPixelWidth % 256 > 0) fullTileCols++;

            int fullTileRows = targetPixelHeight / 256;
            if (targetPixelHeight % 256 > 0) fullTileRows++;

            // Each cell of this raster is one 256-cell output tile, so its cell index is the tile
            // index tIdx.
            var fullTileRaster = new RasterDefinition(targetAvailable.UpperLeft, outputCellSize * 256,
                fullTileRows, fullTileCols);

            // do a 'loop' here -- note this was originally a thread per yield renderblock loop expansion.
            void func(int tIdx, T[] sourceBuffer, T[] outputBuffer)
            {
                var extent = fullTileRaster.CellExtent(tIdx);
                var targetRaster = new RasterDefinition(extent, 256, 256);

                // The source is then transformed from the 'easier' direction
                var sourceTiled = new RasterDefinition(extent.Transform(reverseTransformer), oversampleTileSize, oversampleTileSize);

                // sourceBuffer is passed by ref but is a local of func, so a buffer reallocated
                // here is used only for this tile and is not kept.
                source.Resample(new ResampleArgs(sourceTiled), ref sourceBuffer);

                // This step does the source-target warp
                // outputBuffer pre-set to noDataValue
                Utility.Buffers.ArraySetAll(outputBuffer, noDataValue);
                WarpData(sourceTiled, sourceBuffer, targetRaster, ref outputBuffer, reverseTransformer);
                // outputBuffer is reused for the next tile on this thread, so tileAction must copy
                // anything it keeps.
                tileAction(fullTileRaster, targetRaster, tIdx, outputBuffer);
            }

            // With the Performance intent tiles are processed serially through one pair of
            // buffers; otherwise each worker thread gets its own pair through ThreadLocal.
            if (intent == Utility.ParallelizationIntent.Performance)
            {
                // the OS manages memory well and yields datapoint to producer thread efficiently with synchronous execution
                var sourceBuffer = new T[oversampleTileSize * oversampleTileSize];
                var outputBuffer = new T[256 * 256];
                for (int tIdx = 0; tIdx < fullTileRaster.CellCount; tIdx++)
                {
                    func(tIdx, sourceBuffer, outputBuffer);
                }
                return;
            }
            else
            {
                var sourceBufferTL = new ThreadLocal<T[]>(() => { return new T[oversampleTileSize*oversampleTileSize]; });
                var outputBufferTL = new ThreadLocal<T[]>(() => { return new T[256 * 256]; });
                Parallel.For(0, fullTileRaster.CellCount, tIdx => func(tIdx,sourceBufferTL.Value, outputBufferTL.Value));
            }
        }


        public static T[] SamplePoints<T>(RasterDefinition sourceRaster, T[] sourceData, IList<Point> points, T? noDataValue)
            where T : struct
        {
            // Only float and int are dispatched; other types throw.
            if (typeof(T) == typeof(float))
            {
                return SamplePoints(sourceRaster, sourceData as float[], points, noDataValue as float?) as T[];
            }
            else if (typeof(T) == typeof(int))
            {
                return SamplePoints(sourceRaster, sourceData as int[], points, noDataValue as int?) as T[];
            }
            throw new NotImplementedException();
        }

        public static int[] SamplePoints(RasterDefinition sourceRaster, int[] sourceData, IList<Point> points, int? noDataValue)
        {
            // Run the relevant iterators on all requested points
            int n = points.Count;
            // Without a supplied no-data value, outside points read -1.
            int noValue = -1;
            if (noDataValue != null)
            {
                noValue = noDataValue.Value;
            }
            
            int[] outputPointValues = new int[n];
            for (int i=0;i<n;i++)
            {
                // CellIndexBounded returns -1 for points outside the grid, which get noValue.
                int sourceIdx = sourceRaster.CellIndexBounded(points[i]);
                if (sourceIdx == -1)
                {
                    outputPointValues[i] = noValue;
                    continue; // not needed, here for clarity
                }
                else
                {
                    outputPointValues[i] = sourceData[sourceIdx];
                }
            }
            return outputPointValues;
        }
        public static float[] SamplePoints(RasterDefinition sourceRaster, float[] sourceData, IList<Point> points, float? noDataValue)
        {
            // Run the relevant iterators on all requested points
            int n = points.Count;
            // Without a supplied no-data value, outside points read -9999.
            float noValue = -9999;
            if (noDataValue != null)
            {
                noValue = noDataValue.Value;
            }
            
            float[] outputPointValues = new float[n];
            for (int i=0;i<n;i++)
            {
                int sourceIdx = sourceRaster.CellIndexBounded(points[i]);
                if (sourceIdx == -1)
                {
                    outputPointValues[i] = noValue;
                    continue; // not needed, here for clarity
                }
                else
                {
                    outputPointValues[i] = sourceData[sourceIdx];
                }
            }
            return outputPointValues;
        }


        public static int ConvolutionMaxRadiusPixels = 100;

        /// <summary>
        /// Copies the cells of range, row by row, from data laid out on raster into result.
        /// </summary>
        public static void CopyRange<T>(RasterDefinition raster, T[] data, PixelRange range, Memory<T> result)
        {
            var dst = result.Span;
            int width = range.ColCount;
            int o = 0;
            for (int r = range.MinRow; r <= range.MaxRow; r++)
            {
                data.AsSpan(r * raster.Cols + range.MinCol, width).CopyTo(dst.Slice(o, width));
                o += width;
            }
        }
    }
}
