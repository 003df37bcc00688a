/*
 * Reads and writes HDF5 rasters stored as a 2D dataset, with one row per profile (band). Each row
 * holds either the whole raster or a run of 256×256 blocks. H5MultiBandRasterProvider opens an
 * existing dataset through a caller's shared H5Reader wrapper. It checks the dataset and its
 * metadata and can also find a companion vertical dataset. After that it serves blocks through a
 * size-limited cache keyed by profile and block. H5MultiBandTileWriter creates the dataset with
 * one chunk per tile. It sizes the dataset to every profile and tile and reads and writes whole
 * chunks by address.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;
using Geospatial.GDALAssist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;
using H5Assist.Identifiers;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Extensions;
using Utility.Logging;
using Utility.Memory;

namespace Geospatial.IO;

[DebuggerDisplay("{GetDebuggerDisplay(),nq}")]
public class H5MultiBandRasterProvider<T> : IDisposable, IMultiBandRasterProvider<T>
    where T : unmanaged, IEquatable<T>
{
    static readonly ILogger _logger = LogHelper.GetLogger("H5BandedRasterDataSource");
    /// <summary>
    /// The caller supplies this wrapper; Dispose and the finalizer both dispose it along with the
    /// dataset wrappers.
    /// </summary>
    protected NativeResourceWrapper<H5Reader> _hwrap = null!;
    protected NativeResourceWrapper<H5Reader, H5DatasetID> _hzDset = null!;
    protected NativeResourceWrapper<H5Reader, H5DatasetID> _vertDset = null!;
    bool _isDisposed;
    /// <summary>
    /// Each cache entry holds one block of BlockSize.PixelCount values for one profile.
    /// </summary>
    ArrayCacheManager<(int profileIndex, int blockIndex), T> _cache = null!;

    /// <summary>
    /// When this is true, each profile row is split into 256×256 blocks. When it is false, each
    /// profile has a single block 0 that covers the whole raster.
    /// </summary>
    protected bool _isTiled;

    public int ProfileCount { get; private set; }
    public BlockSize BlockSize { get; private set; }
    public Extent ValidExtent => RasterDefinition.Extent;
    public T? NoDataValue { get; private set; }

    public RasterDefinition RasterDefinition { get; private set; }
    /// <summary>
    /// This is the chunk shape of the vertical dataset, or NullBlockSize when the file has no
    /// vertical dataset.
    /// </summary>
    public BlockSize VerticallyChunkedBlockSize { get; private set; }

    //============================================================
    protected H5MultiBandRasterProvider() { }

    public static OperationResult TryOpen(
        NativeResourceWrapper<H5Reader> hwrap,
        string datasetName,
        out H5MultiBandRasterProvider<T>? result) {
        // Only a null or disposed wrapper throws; every other failure comes back in the
        // OperationResult, and result is set even then.
        if (hwrap == null || hwrap.IsDisposed) throw new ArgumentException("hwrap is null or disposed.");



        return TryInitBandedInternal(
            hwrap,
            datasetName,
            out result);
    }

    public static H5MultiBandRasterProvider<T> Open(
        NativeResourceWrapper<H5Reader> hwrap,
        string datasetName)
    {
        if (hwrap == null || hwrap.IsDisposed) throw new ArgumentException("hwrap is null or disposed.");

        var result = TryInitBandedInternal(
            hwrap,
            datasetName,
            out H5MultiBandRasterProvider<T>? output);

        // On failure, Release drops the dataset handles without touching the caller's hwrap, and
        // then a generic exception is thrown.
        if (!result.Result) {
            if (output != null) Release(output);
            throw new Exception("Could not open target dataset.");
        }

        return output!;
    }

    /// <summary>
    /// A provider that failed to open is dropped, so its dataset handles are released here and
    /// its finalizer is suppressed; that finalizer would dispose the caller's file wrapper.
    /// </summary>
    protected static void Release(H5MultiBandRasterProvider<T> item) {
        item._vertDset?.Dispose();
        item._hzDset?.Dispose();
        GC.SuppressFinalize(item);
    }
    //============================================================
    // The TryInitBanded methods are designed to be composed and called in a
    // parent object.  You can create a Banded instance and configure the desired
    // fields, then call this variant to complete your banded instance configuration
    protected static OperationResult TryInitBandedInternal(
        NativeResourceWrapper<H5Reader> hwrap,
        string datasetName,
        out H5MultiBandRasterProvider<T>? result) {
        // A new instance is assigned before any check, so the out value is non-null even when the
        // returned result reports failure.
        result = new H5MultiBandRasterProvider<T>();

        

        return TryInitBandedInternal(result, hwrap, datasetName);
    }

    protected static OperationResult TryInitBandedInternal(
        H5MultiBandRasterProvider<T> item,
        NativeResourceWrapper<H5Reader> hwrap,
        string datasetName) {
        // Each dataset wrapper is built from a function that opens its dataset by name on a given
        // H5Reader.
        item._hzDset = new(hr => hr.OpenDataset(datasetName));

        item._hwrap = hwrap;

        var vertDatasetName = H5RasterWriter.GetDefaultVerticalDatasetName(datasetName);
        item._vertDset = new(hr => hr.OpenDataset(vertDatasetName));
        var result = hwrap.UseResource(hr => {
            var fn = hr.Filename;
            // The checks run in order: the dataset exists, its raster definition parses, and its
            // rank is 2. The first failure is returned with the file and dataset names.
            if (!hr.ExistsAsDataset(datasetName))
                return OperationResult.Fail(H5Reader.MessageCodes.GetDatasetNotFound(fn, datasetName));

            return item._hzDset.UseResource(hr, dsetId => {
                item.RasterDefinition = HDF5VectorReader.TryReadRasterDefinition(hr, datasetName);
                if (item.RasterDefinition.IsNull())
                    return OperationResult.Fail(MessageCodes.GetCouldNotFindOrParseRequiredData(
                                                    fn, datasetName,
                                                    nameof(RasterDefinition)));

                // A tiled dataset uses fixed 256×256 blocks. Otherwise the block is the full
                // raster, so ReadBlock reads an entire row as block 0.
                if (H5RasterWriter.IsTiledConfig(hr, datasetName)) {
                    item.BlockSize = new BlockSize(256, 256);
                    item._isTiled = true;
                }
                else {
                    item.BlockSize = item.RasterDefinition.FullBlockSize();
                    item._isTiled = false;
                }

                // The NoData attribute is optional; when it is missing, NoDataValue is null.
                if (hr.TryReadAttributeScalar<T>(datasetName, "NoData", out var noDataVal))
                    item.NoDataValue = noDataVal;
                else
                    item.NoDataValue = null;


                var dims = hr.GetDatasetDimensions(datasetName);
                if (dims.Length != 2)
                    return OperationResult.Fail(H5Reader.MessageCodes.GetDatasetIncorrectRank(fn, datasetName,
                                                                                               2, dims.Length));

                // Only the first dimension is stored, as the profile count; the row length is not
                // compared with the block size here.
                item.ProfileCount = (int)dims[0];

                // there could be a vertical dataset.
                if (hr.ExistsAsDataset(vertDatasetName)) {

                    // Only the vertical dataset's rank and chunk shape are read, and its chunk
                    // dimensions are narrowed to int.
                    var res = item._vertDset.UseResource(hr, vertId => {
                        var vertDims = hr.GetDatasetDimensions(vertDatasetName);
                        if (vertDims.Length != 2)
                            return OperationResult.Fail(H5Reader.MessageCodes.GetDatasetIncorrectRank(fn,vertDatasetName,
                                                                                                       2, vertDims.Length));

                        var csize = hr.GetChunkSize(vertDatasetName);
                        item.VerticallyChunkedBlockSize = new BlockSize((int)csize[0], (int)csize[1]);

                        return OperationResult.Success();
                    });
                    // A bad vertical dataset fails the whole open, and the cache is then never
                    // created.
                    if (!res.Result) return res;

                }
                else {
                    item.VerticallyChunkedBlockSize = BlockSize.NullBlockSize;
                }


                return OperationResult.Success();
            });
        });

        // The cache is created only on success, so ReadBlock needs an instance whose open
        // succeeded.
        if (result.Result) {
            // ************ Configure Cache ***********
            item._cache = new ArrayCacheManager<(int profileIndex, int blockIndex), T>();
            // 128 × 1024 × 1024 = 134,217,728 bytes of cached block data.
            item._cache.CacheManager.MaxCacheSizeBytes = 128 * 1024 * 1024; // 128 is number of megs
        }

        return result;
    }
    //================================================
    public bool ReadBlock(int profileIndex, long blockIndex, Memory<T> block) {
        // An untiled dataset has only block 0 per profile, so any other index throws.
        if (!_isTiled && blockIndex != 0) throw new ArgumentException(nameof(blockIndex));

        // The key narrows blockIndex to int. The populate function runs to fill buf from the file,
        // and the onload function copies buf into the caller's block. The block must be at least
        // as long as buf, or CopyTo throws.
        _cache.BuildOrUseExisting((profileIndex, (int)blockIndex), BlockSize.PixelCount,
                                  // Populate Func
                                  buf => {
                                      _hwrap.UseResource(
                                          hr => {
                                              _hzDset.UseResource(hr,
                                                                  ds => {
                                                                      if (_isTiled) {
                                                                          // For example, with 256×256 blocks, block 3 starts
                                                                          // at element 3 × 65,536 = 196,608 of that profile's
                                                                          // row.
                                                                          var offset = blockIndex * BlockSize.PixelCount;
                                                                          hr.ReadPartialRow(ds, profileIndex, (int)offset, buf);
                                                                      }
                                                                      else {
                                                                          hr.ReadRow(ds, profileIndex, buf);
                                                                      }
                                                                  });
                                          });
                                  },

                                  // Onload Func
                                  buf => {
                                      buf.CopyTo(block);
                                  });

        // The result is always true; read failures surface as exceptions.
        return true;
    }

    public bool ReadVerticalBlock(int verticalBlockIndex, Memory<T> block) {
       
        if (VerticallyChunkedBlockSize.IsNull()) throw new Exception("This file does not have a vertically chunked dataset.");
        throw new NotImplementedException();
    }

    string GetDebuggerDisplay() =>
        $"({ProfileCount} Profiles)";

    #region Dispose

    /// <summary>
    /// The same disposal runs for disposing true or false, so the finalizer also disposes the
    /// caller's hwrap. This is why Release suppresses the finalizer on providers that failed to
    /// open.
    /// </summary>
    protected virtual void Dispose(bool disposing) {
        if (!_isDisposed) {
            _vertDset?.Dispose();
            _hzDset?.Dispose();
            _hwrap?.Dispose();
            _isDisposed = true;
        }
    }

    ~H5MultiBandRasterProvider() {
        Dispose(false);
    }

    public void Dispose() {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
    #endregion Dispose



    public static class MessageCodes
    {
        public static readonly MessageClass CouldNotFindOrParseRequiredData = new("GenericParseErrors_RequiredParameterMissing", MessageSeverity.Error,
                                                                                  "{FileName} is missing required data on {DatasetName} ({ExpectedData}.");
        public static Message GetCouldNotFindOrParseRequiredData(string filename, string datasetName, string expectedData) {
            return CouldNotFindOrParseRequiredData.Create(filename, datasetName, expectedData);
        }
    }
}

//======================================================================================================================
/// <summary>
///     Multi-profile, single pyramid level, tiled raster stored in an HDF5 dataset.
///     All operations conducted on the level 0 data.
/// </summary>
/// <typeparam name="T"></typeparam>
public class H5MultiBandTileWriter<T> : IMultiBandTileReaderWriter<T>
    where T : unmanaged, IEquatable<T>
{

    private static readonly ILogger _logger = LogHelper.GetLogger("H5TileWriter");

    /// <summary>
    /// One tile is 256 × 256 = 65,536 values, which is also the chunk length of the dataset.
    /// </summary>
    public const int DefaultTileSize = 256;
    bool _isDisposed;
    /// <summary>
    /// This is true only when the constructor created the H5Writer from a filename. Only then does
    /// Dispose close the writer; a writer passed in stays open for its owner.
    /// </summary>
    private readonly bool _shouldClean;
    private readonly H5Writer _hw;
    private readonly string _dsetName;
    /// <summary>
    /// Flush replaces this handle, so it is not readonly.
    /// </summary>
    private H5DatasetID _dset;

    public string Filename { get; }
    public RasterDefinition TiledRasterDefinition { get; }

    public RasterDefinition RasterDefinition { get; }

    public int TileSize => DefaultTileSize;

    public BlockSize BlockSize { get; }

    public Extent ValidExtent => RasterDefinition.Extent;

    public T? NoDataValue { get; }

    public Projection? Projection { get; set; }

    public H5Writer Writer => _hw;

    public bool CanWriteTilesInParallel { get; } = true;

    // IMultiBand
    public int ProfileCount { get; }

    public BlockSize VerticallyChunkedBlockSize {
        get => throw new NotImplementedException();
    }
    // ========================================
    public H5MultiBandTileWriter(string filename, string datasetName,
                                 RasterDefinition worldRaster, int profileCount,
                                 T? noDataValue,
                                 Projection? projection = null) {
        Filename = filename;
        _dsetName = datasetName;

        RasterDefinition = worldRaster;
        ProfileCount = profileCount;
        // The tiled definition treats each 256×256 tile as one cell; it supplies the tile count
        // and the tile extents.
        TiledRasterDefinition = RasterDefinition.TiledRaster(TileSize);
        NoDataValue = noDataValue;

        Projection = projection;

        BlockSize = new BlockSize(TileSize, TileSize);

        _shouldClean = true;
        _hw = new H5Writer(filename);
        InitDs();
    }

    public H5MultiBandTileWriter(H5Writer writer, string datasetName,
                                 RasterDefinition worldRaster, int profileCount,
                                 T? noDataValue,
                                 Projection? projection = null) {
        _hw = writer;
        Filename = writer.Filename;
        _dsetName = datasetName;

        RasterDefinition = worldRaster;
        ProfileCount = profileCount;
        TiledRasterDefinition = RasterDefinition.TiledRaster(TileSize);
        NoDataValue = noDataValue;

        Projection = projection;

        BlockSize = new BlockSize(TileSize, TileSize);

        _shouldClean = false;
        InitDs();
    }

    private void InitDs() {
        // A chunk shape of 1 × 65,536 gives one chunk per profile per tile, filled with
        // NoDataValue or default(T).
        _hw.Create2dExtendibleDataset<T>(_dsetName,
                                         1, BlockSize.PixelCount,
                                         NoDataValue ?? default!);

        _dset = _hw.OpenDataset(_dsetName);

        ulong dim0NCols = (ulong)ProfileCount;

        // For example, a tiled raster with 6 cells gives 6 × 65,536 = 393,216 values in each
        // profile row.
        ulong dim1ChunkCount =
            (ulong)TiledRasterDefinition.CellCountLong * (ulong)TileSize * (ulong)TileSize;

        // The dataset is created at one row and is then extended here to one row per profile.
        _hw.SetExtent(_dset, dim0NCols, dim1ChunkCount);

        // Set metadata
        H5RasterWriter.WriteNoData(_hw, _dsetName, NoDataValue ?? default);
        H5RasterWriter.SignRaster(_hw, _dsetName, RasterDefinition, true);
    }

    //===========================================
    public void WriteBlock(int profileIndex, int blockIndex, Memory<T> data) {
        // The chunk address is the profile row paired with the block index, which is the same pair
        // that ReadBlock uses.
        var addr = new[] { profileIndex, blockIndex };
        _hw.WriteChunkDirect(_dset, addr, data);
    }

    public bool ReadBlock(int profileIndex, long blockIndex, Memory<T> data) {
        var addr = new[] { profileIndex, (int)blockIndex };
        _hw.ReadChunkDirect(_dset, addr, data);
        // The result is always true; failures come from the H5Writer call.
        return true;
    }

    /// <summary>
    /// The tile's extent comes from its cell in the tiled definition, with TileSize columns and
    /// rows.
    /// </summary>
    public RasterDefinition GetTileRasterDefinition(Pixel tileIdx) {
        return new RasterDefinition(
            TiledRasterDefinition.CellExtent(tileIdx),
            TileSize, TileSize);
    }

    public bool ReadVerticalBlock(int verticalBlockIndex, Memory<T> block) => throw new NotImplementedException();

    /// <summary>
    /// Flush only closes the dataset handle and opens a new one by name; the H5Writer itself stays
    /// open.
    /// </summary>
    public void Flush() {
        _dset.Dispose();
        _dset = _hw.OpenDataset(_dsetName);
    }

    //============================================================
    protected virtual void Dispose(bool disposing) {
        if (!_isDisposed) {
            // The dataset handle is closed before the writer it came from is disposed.
            _dset.Dispose();
            if (_shouldClean)
                _hw.Dispose();
            _isDisposed = true;
        }
    }

    ~H5MultiBandTileWriter() {
        // The warning shows that Dispose was skipped; Dispose(false) still closes the handles from
        // the finalizer.
        if (!_isDisposed)
           _logger.LogWarning("H5TileWriter not disposed - caught by Garbage Collector. ({fn})",Filename);
        Dispose(false);
    }

    public void Dispose() {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
