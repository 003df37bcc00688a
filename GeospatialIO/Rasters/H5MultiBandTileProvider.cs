using System.Security.Cryptography;
using Geospatial.Rasters;
using H5Assist;
using Utility;
using Utility.Logging;

namespace Geospatial.IO.Rasters
{
    /// <summary>
    /// Provides a tile-based mechanism to read and store
    /// elements of type T from and to H5 files.
    /// </summary>
    /// <remarks>
    /// <para>
    /// The tile size is the same as the H5-native block size.  This may become
    /// more flexible in the future.
    /// </para>
    /// </remarks>
    /// <typeparam name="T"></typeparam>
    public class H5MultiBandTileProvider<T>
        : H5MultiBandRasterProvider<T>, IMultiBandTileProvider<T> where T : unmanaged, IEquatable<T>
    {

        #region IMultiBandTileProvider
        /// <summary>
        /// TileSize uses only the width; this matches BlockSize because opening fails unless the
        /// block is square.
        /// </summary>
        public int TileSize => BlockSize.Width;

        public RasterDefinition TiledRasterDefinition => RasterDefinition.TiledRaster(TileSize);
        #endregion

        #region INITIALIZE
        /// <summary>
        /// Opens an existing tiled, multiband dataset in an H5 file.  Fails if the dataset
        /// is not tiled or if its tiles are not square.
        /// </summary>
        /// <param name="hwrap"></param>
        /// <param name="datasetName">Name of the data set.</param>
        /// <param name="result"></param>
        /// <returns></returns>
        public static OperationResult TryOpen(NativeResourceWrapper<H5Reader> hwrap, string datasetName, out H5MultiBandTileProvider<T>? result)
        {
            // A disposed wrapper is rejected with an exception rather than a failed result.
            if (hwrap == null || hwrap.IsDisposed)
                throw new ArgumentException("hwrap is null or disposed.");

            return TryInitBandedInternal(hwrap, datasetName, out result);
        }


        protected static OperationResult TryInitBandedInternal(NativeResourceWrapper<H5Reader> hwrap, string datasetName, out H5MultiBandTileProvider<T>? result)
        {
            // The instance is created first because the base initializer fills it in place; on
            // every failure it is set back to null, so callers never get a partly opened provider.
            result = new H5MultiBandTileProvider<T>();

            var sor = TryInitBandedInternal(result, hwrap, datasetName);
            if (!sor.Result)
            {
                Release(result);
                result = null;
                return sor;
            }

            // The tiled check runs only after base initialization succeeds, because _isTiled is
            // read from the opened dataset.
            if (!result._isTiled)
            {
                Release(result);
                result = null;
                return OperationResult.Fail("Not a tiled data source.");
            }

            // A non-square block is rejected here so that TileSize can come from the block width
            // alone.
            if (!result.BlockSize.IsSquare())
            {
                Release(result);
                result = null;
                return OperationResult.Fail("Tiling scheme isn't square.");
            }

            return OperationResult.Success();
        }
        #endregion

    }
}
