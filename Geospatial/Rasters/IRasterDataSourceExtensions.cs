using Geospatial.Vectors;
using System;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Provides extension methods for implementations of the interface IRasterDataSource.
    /// </summary>
    public static class IRasterDataSourceExtensions
    {
        /// <summary>
        /// Reads the entire profile of this datasource.
        /// </summary>
        /// <typeparam name="T">Data raster element type</typeparam>
        /// <param name="src">Data source to read from</param>
        /// <param name="data">Array to write into. We'll "resize" it if necessary</param>
        public static void ReadProfile<T>(this IRasterDataSource<T> src, ref T[] data) where T : unmanaged
        {
            // The output is grown to hold every cell of the raster; blocks are then copied into it
            // one at a time.
            Utility.Buffers.EnsureArraySize(ref data, src.RasterDefinition.CellCount);
            BlockSize bs = src.BlockSize;
            RasterDefinition rasterDef = src.RasterDefinition;
            rasterDef.GetBlockDimensions(bs, out int blockCols, out int blockRows);
            // Every block is read in row-major order, so the whole profile is filled after the
            // loop.
            int blockCount = blockCols * blockRows;

            // The block buffer is allocated once and reused for every block.
            T[] blockData = new T[bs.PixelCount];
            for (int block = 0; block < blockCount; block++)
            {
                RasterDefinition blockRaster = rasterDef.GetBlockRaster(bs, block);
                src.ReadBlock(block, ref blockData);
                RasterOperations.CopyTo(blockRaster, blockData, src.RasterDefinition, data);
            }
        }

        /// <inheritdoc cref="IRasterDataSourceExtensions.ReadProfile{T}(IRasterDataSource{T}, ref T[])"/>
        public static T[] ReadProfile<T>(this IRasterDataSource<T> src) where T : unmanaged
        {
            T[] outdata = null;
            src.ReadProfile(ref outdata);
            return outdata;
        }
    }
}
