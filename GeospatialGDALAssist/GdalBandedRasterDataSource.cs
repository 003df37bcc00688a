/*
 * Reads a single GDALRaster block by block. When it is built from a connection string, it owns the
 * raster and disposes it. When it is given a raster, the caller keeps ownership. Init takes the
 * band count, the block size and the no-data value from band 1, and takes the extent and
 * definition from the raster as a whole. ReadBlock turns a block index into a sub-raster with
 * GetBlockRaster and reads one band into it.
 */
using OSGeo.GDAL;
using System;
using Geospatial.Vectors;
using Geospatial.Rasters;
using Utility;

namespace Geospatial.GDALAssist
{
    public class GdalBandedRasterDataSource<T> : IBandedRasterDataSource<T> where T : struct, IEquatable<T>
    {
        private readonly GDALRaster _gdr;
        private readonly NativeResourceMode _resourceMode;

        #region IBandedRasterDataSource<T> Members

        /// <summary>
        /// Every read goes through the one shared _gdr, so blocks are not read in parallel.
        /// </summary>
        public bool CanReadBlocksInParallel => false;

        public BlockSize BlockSize { get; private set; }

        public int ProfileCount { get; private set; }

        /// <summary>
        /// There is no vertical chunking, which matches ReadVerticalBlock throwing
        /// NotSupportedException.
        /// </summary>
        public BlockSize VerticallyChunkedBlockSize => BlockSize.NullBlockSize;

        #endregion

        #region IRaster Members

        public RasterDefinition RasterDefinition { get; private set; }

        public Extent ValidExtent { get; private set; }

        #endregion

        #region ISurface

        public T? NoDataValue { get; set; }

        #endregion

        #region Constructor / Destructor

        public GdalBandedRasterDataSource(string connectionString)
        {
            _gdr = new GDALRaster(connectionString);
            _resourceMode = NativeResourceMode.DisposeObject;

            Init();
        }
        public GdalBandedRasterDataSource(GDALRaster gdr)
        {
            _gdr = gdr;
            _resourceMode = NativeResourceMode.DoNotDispose;
            Init();
        }

        private void Init()
        {
            ProfileCount = _gdr.GetBandCount();

            _gdr.GetBlockSize(1, out var x, out var y);
            // GDAL gives x and then y, and BlockSize is built with y first.
            BlockSize = new BlockSize(y, x);

            //Get no data value.
            //If we can't, we leave it undefined.
            if (_gdr.TryGetNoData<T>(1, out var nd))
                NoDataValue = nd;
            else
                NoDataValue = null;

            ValidExtent = _gdr.GetFullNativeExtents();
            RasterDefinition = _gdr.GetNativeRaster();            
        }               

        #endregion

        #region Methods

        public void ReadBlock(int profileIndex, int blockIndex, ref T[] block)
        {
            var rD = RasterDefinition.GetBlockRaster(BlockSize, blockIndex);
            // profileIndex is zero-based, and the GDAL band number is profileIndex + 1.
            _gdr.ReadBand(profileIndex+1, rD,ref block, out var pr);
        }

        public void ReadVerticalBlock(int verticalBlockIndex, ref T[] block)
        {
            throw new NotSupportedException();
        }
        #endregion

        #region IDisposable Support
        private bool disposedValue = false; // To detect redundant calls

        /// <summary>
        /// The raster is disposed only when this object opened it itself. A raster passed in is
        /// left for its owner to dispose, and repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (_resourceMode == NativeResourceMode.DisposeObject)
                    {
                        _gdr?.Dispose();
                    }
                }

                disposedValue = true;
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
