/*
 * Adds block-grid helpers to raster providers: block counts derived from the raster definition and
 * block size, reading one block by its column and row position, and assembling every block into
 * one full-raster buffer. ReadAll walks the blocks in index order, reads each into one reused
 * block buffer and copies it into its place in the destination.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility.Algorithms;

namespace Geospatial.Rasters
{
    public static class IRasterProviderExtensions
    {
        public static int BlocksWide<T>(this IRasterProvider<T> tp) where T : unmanaged, IEquatable<T>
        => tp.RasterDefinition.GetBlocksWide(tp.BlockSize);

        public static int BlocksTall<T>(this IRasterProvider<T> tp) where T : unmanaged, IEquatable<T>
            => tp.RasterDefinition.GetBlocksTall(tp.BlockSize);

        public static int BlockCount<T>(this IRasterProvider<T> tp) where T : unmanaged, IEquatable<T>
        {
            tp.RasterDefinition.GetBlockDimensions(tp.BlockSize, out var blocksWide, out var blocksHigh);
            return blocksWide * blocksHigh;
        }

        /// <summary>
        /// Blocks are numbered row by row, so with 3 blocks across, position X=1, Y=2 becomes index
        /// 2*3+1 = 7.
        /// </summary>
        public static bool ReadBlock<T>(this IRasterProvider<T> tp, Pixel tileIdx, Memory<T> data) where T : unmanaged, IEquatable<T>
        {
            var blocksWide = BlocksWide(tp);
            return tp.ReadBlock(tileIdx.Y * blocksWide + tileIdx.X, data);
        }

        public static void ReadAll<T>(this IRasterProvider<T> src, Memory<T> data) where T : unmanaged, IEquatable<T>
        {
            // The destination must hold exactly one value per raster cell; any other length throws
            // before anything is read.
            if(data.Length != src.RasterDefinition.CellCount)
            {
                throw new ArgumentException();
            }
            src.RasterDefinition.GetBlockDimensions(src.BlockSize, out var blocksWide, out var blocksHigh);
            var nBlocks = blocksWide * blocksHigh;
            var buffer = new T[src.BlockSize.PixelCount];
            for(var i = 0; i < nBlocks; i++)
            {
                var trSource = src.RasterDefinition.GetBlockRaster(src.BlockSize, i);
                // The buffer is reset to no-data before each read, so a block that fails to read
                // is copied out as no-data rather than as the previous block's values.
                buffer.AsSpan().Fill(src.NoDataValue ?? default);
                _ = src.ReadBlock(i, buffer);
                RasterOperations.CopyTo(trSource, buffer, src.RasterDefinition, data);
            }
        }

        /// <summary>
        /// Allocates a cell-count array and fills it through the Memory overload, so the length
        /// check there always passes.
        /// </summary>
        public static T[] ReadAll<T>(this IRasterProvider<T> src) where T : unmanaged, IEquatable<T>
        {
            var data = new T[src.RasterDefinition.CellCount];
            src.ReadAll(data.AsMemory());
            return data;
        }
    }
}
