using H5Assist.Identifiers;
using Utility;
using Utility.Logging;
using Utility.Memory;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics;
using System.Collections.Generic;

namespace H5Assist.Caching;

/// <summary>
/// Supports row-by-row access to a large dataset without loading the whole dataset into memory.
/// Has caching to prevent wasted reads. The dataset must be chunked by rows. Supports concurrent access.
/// </summary>
/// <typeparam name="T"></typeparam>
public class H5RowCache<T> : IDisposable where T : unmanaged
{
    private ILogger _logger = LogHelper.GetLogger("H5RowCache");

    private NativeResourceWrapper<H5Reader> _wrapper;

    private readonly Dictionary<string, DatasetParameters> _parameters = [];

    private ArrayCacheManager<ChunkDescriptor, T> _chunkCache =
        new ArrayCacheManager<ChunkDescriptor, T>();

    /// <summary>
    /// Create a cache using a reader you manage.
    /// </summary>
    /// <param name="h5r"></param>
    public H5RowCache(H5Reader h5r)
    {
        _wrapper = new NativeResourceWrapper<H5Reader>(h5r);
    }

    /// <summary>
    /// Create a cache best suited for the given access pattern against the given file.
    /// </summary>
    /// <param name="filename">H5 file to use</param>
    /// <param name="keepHandleOpen">If true, will keep a handle open to the provided file. Otherwise will open/close on each file access.</param>
    public H5RowCache(string filename, bool keepHandleOpen = false)
    {
        _wrapper = keepHandleOpen ? H5ResourceWrapper.KeepOpen(filename) : H5ResourceWrapper.OpenOnDemand(filename);
    }

    public void UseReader(Action<H5Reader> readAction)
    {
        _wrapper.UseResource(readAction);
    }

    public K UseReader<K>(Func<H5Reader, K> readAction)
    {
        return _wrapper.UseResource(readAction);
    }

    private bool TryGetDatasetParams(string dset, out DatasetParameters ds)
    {
        lock (_parameters) return _parameters.TryGetValue(dset, out ds);
    }

    private void SetDatasetParameters(DatasetParameters ds)
    {
        lock (_parameters) _parameters[ds.Name] = ds;
    }

    public void GetRow(string dataset, int readRow, Memory<T> outBuffer)
    {
        if (TryGetDatasetParams(dataset, out DatasetParameters dsParams))
        {
            // Cached parameters are used, so the read does not hold the reader while looking up
            // the dataset shape.
            ReadChunk(dsParams, null, readRow, outBuffer);
            return;
        }
        this._wrapper.UseResource((hr) =>
        {
            dsParams = hr.GetDatasetParameters(dataset);
            AssertRowChunked(dsParams);
            SetDatasetParameters(dsParams);

            ReadChunk(dsParams, hr, readRow, outBuffer);
        });
    }

    private void ReadChunk(DatasetParameters dsParams, H5Reader hr, int readRow, Memory<T> outBuffer)
    {
        string dataset = dsParams.Name;
        int chunkIdx = ChunkIndex(dsParams.ChunkDimensions, readRow);
        // Row chunks lie along axis 0, so the second chunk coordinate is always 0.
        ChunkDescriptor dset = new(dataset, chunkIdx, 0);

        // The loader runs only when the chunk is not cached. A null reader means a fresh reader
        // scope is opened from the wrapper.
        this._chunkCache.BuildOrUseExisting(dset, (int)dsParams.ElementsPerChunk, (buf) =>
        {
            Stopwatch sw = new();
            sw.Start();
            //Lock on the access to the reader. Currently doesn't matter because if we have pulled the chunk off disk,
            //the lock is already held. However, if we implement eviction, we would need to lock down here.
            if (hr == null)
            {
                this._wrapper.UseResource((s) =>
                {
                    using (H5DatasetID dsetId = s.OpenDataset(dataset))
                    {
                        s.ReadChunkDirect(dsetId, [chunkIdx, 0], buf);
                    }
                });
            }
            else
            {
                using (H5DatasetID dsetId = hr.OpenDataset(dataset))
                {
                    hr.ReadChunkDirect(dsetId, [chunkIdx, 0], buf);
                }
            }
            sw.Stop();
            _logger.LogDebug("{Dataset} chunk read in {Duration} ms.", dataset, sw.Elapsed.TotalMilliseconds);
        },
        chunkBuf =>
        {
            // This uses the dataset width as the row stride, which is valid because row chunking
            // requires the chunk width to equal it. Row 25 with 10-row chunks starts at element 5
            // * ncols of chunk 2.
            int ncols = (int)dsParams.Dimensions[1];
            int chunkSizeOnDim0 = (int)dsParams.ChunkDimensions[0];
            int startRow = chunkIdx * chunkSizeOnDim0;
            int startEl = (readRow - startRow) * ncols;

            //Copy out the row
            chunkBuf.Slice(startEl, ncols).CopyTo(outBuffer);
        });
    }

    /// <summary>
    /// Asserts the following condition, throwing an exception if false.
    /// 1.) The dimensions of the 1th axis are equal to its corresponding chunk dimensions,
    /// indicating chunking by rows 
    /// </summary>
    /// <param name="dsParams"></param>
    private void AssertRowChunked(DatasetParameters dsParams)
    {
        // A dataset counts as row-chunked only when one chunk spans every column.
        if (dsParams.Dimensions[1] != dsParams.ChunkDimensions[1])
        {
            string e = $"{dsParams.Name} is not chunked by rows.";
            _logger.LogError(e);
            throw new Exception(e);
        }
    }

    /// <summary>
    /// Find the chunk index for the given row and chunk dimensions.
    /// </summary>
    /// <param name="chunkDims"></param>
    /// <param name="rowIdx"></param>
    /// <returns></returns>
    private static int ChunkIndex(long[] chunkDims, int rowIdx)
    {
        // For non-negative rows this gives the same result as integer division.
        return (int)Math.Floor(rowIdx / (double)chunkDims[0]);
    }

    private static bool IsOOB(long[] dsetDims, int rowIdx)
    {
        return rowIdx >= dsetDims[0] || rowIdx < 0;
    }

    public void Dispose()
    {
        _wrapper.Dispose();
    }
}
