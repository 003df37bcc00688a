/*
 * Extension methods that build whole profiles or rectangular pixel ranges out of a banded data
 * source's block reads, group sample points by the block that holds them, and wrap a source as a
 * banded raster. Each array-returning overload starts from a null buffer and hands it to its ref
 * overload, which sizes it. The profile and range reads go block by block through one reused block
 * buffer. Each block is then copied into place using the block's own raster definition as the
 * source layout.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Provides extension methods for implementations of interface IBandedRasterDataSource. 
    /// </summary>
    public static class IBandedRasterDataSourceExtensions
    {
        /// <see cref="IBandedRasterDataSourceExtensions.ReadProfile"/>
        public static void ReadProfile<T>(this IBandedRasterDataSource<T> src, int profileIndex, ref T[] data) where T : struct, IEquatable<T>
        {
            Utility.Buffers.EnsureArraySize(ref data, src.RasterDefinition.CellCount);
            BlockSize bs = src.BlockSize;
            RasterDefinition rasterDef = src.RasterDefinition;
            rasterDef.GetBlockDimensions(bs, out int blockCols, out int blockRows);
            // This is the full grid of blocks; for example, 3 block columns by 2 block rows gives
            // blocks 0 to 5, each read in turn.
            int blockCount = blockCols * blockRows;

            // Sized to BlockSize.PixelCount and passed to every ReadBlock call, so this loop
            // allocates no array per block.
            T[] blockData = new T[bs.PixelCount]; 

            for(int block = 0; block < blockCount; block ++)
            {
                RasterDefinition blockRaster = rasterDef.GetBlockRaster(bs, block);
                src.ReadBlock(profileIndex, block, ref blockData);
                // The block's own definition is the source and the whole raster's is the target,
                // so each block's cells land at their place in data.
                RasterOperations.CopyTo(blockRaster, blockData, src.RasterDefinition, data);
            }
        }
        /// <see cref="IBandedRasterDataSourceExtensions.ReadProfile"/>
        public static T[] ReadProfile<T>(this IBandedRasterDataSource<T> src, int profileIndex) where T : struct, IEquatable<T>
        {
            T[] outdata = null;
            src.ReadProfile(profileIndex, ref outdata);
            return outdata;
        }

        /// <see cref="IBandedRasterDataSourceExtensions.ReadRange(IBandedRasterDataSource{T}, int, PixelRange, ref T[])"/>
        public static T[] ReadRange<T>(this IBandedRasterDataSource<T> src, int profileIndex, PixelRange pr) where T : struct, IEquatable<T>
        {
            T[] outdata = null;
            src.ReadRange(profileIndex, pr, ref outdata);
            return outdata;
        }

        /// <see cref="IBandedRasterDataSourceExtensions.ReadRange(IBandedRasterDataSource{T}, int, PixelRange, ref T[])"/>
        public static void ReadRange<T>(this IBandedRasterDataSource<T> src, int profileIndex, PixelRange pr, ref T[] data) where T : struct, IEquatable<T>
        {
            BlockSize bs = src.BlockSize;
            RasterDefinition rasterDef = src.RasterDefinition;

            // A range that is not within the raster is rejected before any buffer is sized or any
            // block is read.
            if (!rasterDef.InRange(pr))
                throw new ArgumentOutOfRangeException("pr");

            // data is sized to the range's cells, not the whole raster's, so it holds only the
            // requested window.
            Utility.Buffers.EnsureArraySize(ref data, pr.CellCount);

            rasterDef.GetBlockDimensions(bs, out int blockCols, out int blockRows);
            // blocks counts block rows and columns rather than pixels, so only blocks touching pr
            // are visited.
            PixelRange blocks = rasterDef.GetBlockRange(bs, pr);
            RasterDefinition subRaster = rasterDef.GetSubRaster(pr);

            T[] blockData = new T[bs.PixelCount];

            for (int k = blocks.MinRow; k <= blocks.MaxRow; k ++)
                 {
                for (int i = blocks.MinCol; i <= blocks.MaxCol; i++)
                {
                    // Block ids run row by row across the block grid; for example, with 4 block
                    // columns, block row 2 and column 1 is id 9.
                    int block = k * blockCols + i;

                    RasterDefinition blockRaster = src.RasterDefinition.GetBlockRaster(bs, block);
                    src.ReadBlock(profileIndex, block, ref blockData);

                    // The target is the subraster for pr, so positions written into data are
                    // relative to the range's upper-left corner.
                    RasterOperations.CopyTo(blockRaster, blockData, subRaster, data);
                }
            }
        }

        /// <summary>
        /// Creates a mapping from block indexes to the indexes of the points that fall in each block.
        /// </summary>
        /// <typeparam name="T">Primitive data type of the data source</typeparam>
        /// <param name="src">Data source</param>
        /// <param name="points">Points to map to blocks.</param>
        /// <returns>Mapping of points to its block associations.</returns>
        public static Dictionary<int, List<int>> GetBlockPointMap<T>(this IBandedRasterDataSource<T> src, IList<Point> points) where T : struct, IEquatable<T>
        {
            RasterDefinition rasterDef = src.RasterDefinition;
            BlockSize blockSize = src.BlockSize;
            Dictionary<int, List<int>> blockBuckets = new Dictionary<int, List<int>>();

            for(int pointIndex = 0; pointIndex < points.Count; pointIndex ++)
            {
                Point p = points[pointIndex];
                int cellIndex = rasterDef.CellIndexBounded(p);
                // DataSourceRasterizer fills the points listed under a block key of -1 with its
                // no-data value.
                int block = rasterDef.GetBlockIndex(blockSize, cellIndex);
                
                // Point indexes are added in input order, so each block's list is ascending and
                // every point sits in exactly one list.
                if(blockBuckets.TryGetValue(block, out List<int> hammer))
                {
                    hammer.Add(pointIndex);
                }
                else
                {
                    hammer = new List<int>();
                    hammer.Add(pointIndex);
                    blockBuckets[block] = hammer;
                }
            }
            return blockBuckets;
        }

        public static IBandedRaster<T> AsBandedRaster<T>(this IBandedRasterDataSource<T> datasource) where T : struct, IEquatable<T>
        {
            // The wrapper keeps this source and reads through it on each call rather than copying
            // its data.
            return new DataSourceRasterizer<T>(datasource);
        }
    }
}
