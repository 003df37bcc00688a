using System;
using System.Runtime.InteropServices;
using Geospatial;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Provides a IRasterDataSource implementation that persists data to memory.
    /// Memory sources are useful as interfaces to older non-streaming applications.
    /// </summary>
    /// <typeparam name="T">Raster element type</typeparam>
    public class MemoryDataSource<T> : IRasterDataSource<T> where T : unmanaged
    {
        #region Public Variables

        public bool CanReadBlocksInParallel => true;
        public BlockSize BlockSize { get; }
        public RasterDefinition RasterDefinition { get; }
        public Extent ValidExtent => this.RasterDefinition.Extent;
        public T? NoDataValue { get; }

        #endregion

        #region Private variables

        /// <summary>
        /// Marshal.SizeOf gives the byte size of T that Buffer.BlockCopy needs for its byte offsets
        /// and counts.
        /// </summary>
        private static readonly int SizeOfT = Marshal.SizeOf(default(T));


        private readonly T[] _buffer;

        #endregion

        #region Public Constructors

        /// <summary>
        /// Creates a new MemoryDataSource
        /// </summary>
        /// <param name="data">Data to represent</param>
        /// <param name="rdef">Raster definition for the given data</param>
        /// <param name="noData">No data value</param>
        public MemoryDataSource(T[] data, RasterDefinition rdef, T? noData = null)
        {
            this.RasterDefinition = rdef;
            _buffer = data;
            this.NoDataValue = noData;
            // Each block is a band of whole rows holding about 4096 bytes. With float (4 bytes)
            // and 256 columns that gives 4 rows; rows wider than 4096 bytes fall back to one row.
            int blockRows = 4096 / SizeOfT / rdef.Cols;
            if (blockRows == 0)
                blockRows = 1;

            this.BlockSize = new BlockSize(blockRows, rdef.Cols);
        }

        #endregion

        #region Public Methods
        public void ReadBlock(int blockIndex, ref T[] block)
        {
            Utility.Buffers.EnsureArraySize(ref block, this.BlockSize.PixelCount);
            PixelRange pr = this.RasterDefinition.GetBlockPixelRange(this.BlockSize, blockIndex);
            // Blocks are whole rows, so a block's cells are contiguous in the row-major buffer and
            // start at its upper-left cell.
            int index = this.RasterDefinition.CellIndex(pr.UpperLeft);
            // The last block can reach past the end of the data; only the cells that remain are
            // copied, and the tail of the buffer is left as it was.
            int count = System.Math.Min(this.BlockSize.PixelCount, _buffer.Length - index);

            Buffer.BlockCopy(_buffer, index * SizeOfT, block, 0, count * SizeOfT);
        }
        #endregion
    }
}
