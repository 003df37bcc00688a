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
/// Supports column-by-column access to a large dataset without loading the whole dataset into memory.
/// Has caching to prevent wasted reads. The dataset must be chunked by columns. Supports concurrent access.
/// </summary>
/// <typeparam name="T"></typeparam>
public class H5ColumnCache<T> : IDisposable where T : unmanaged
{
    private ILogger _logger = LogHelper.GetLogger("H5ColumnCache");

    /// <summary>
    /// Each reader is used through this wrapper, which either holds the file open or opens it per
    /// access.
    /// </summary>
    private NativeResourceWrapper<H5Reader> _wrapper;

    private readonly Dictionary<string, DatasetParameters> _parameters = [];

    private ArrayCacheManager<ChunkDescriptor, T> _chunkCache =
        new ArrayCacheManager<ChunkDescriptor, T>();

    /// <summary>
    /// Create a cache using a reader you manage.
    /// </summary>
    /// <param name="h5r"></param>
    public H5ColumnCache(H5Reader h5r)
    {
        _wrapper = new NativeResourceWrapper<H5Reader>(h5r);
    }

    /// <summary>
    /// Create a cache best suited for the given access pattern against the given file.
    /// </summary>
    /// <param name="filename">H5 file to use</param>
    /// <param name="keepHandleOpen">If true, will keep a handle open to the provided file. Otherwise will open/close on each file access.</param>
    public H5ColumnCache(string filename, bool keepHandleOpen = false)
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

    /// <summary>
    /// Dataset parameters are cached after the first call. Later calls skip the shape check and
    /// read without a reader in hand. outBuffer must hold Dimensions[0] elements.
    /// </summary>
    public void GetColumn(string dataset, int readCol, Memory<T> outBuffer)
    {
        if (TryGetDatasetParams(dataset, out DatasetParameters dsParams))
        {
            ReadChunk(dsParams, null, readCol, outBuffer);
            return;
        }
        this._wrapper.UseResource((hr) =>
        {
            // On first use, the parameters are read and validated inside the same reader scope
            // used for the chunk read.
            dsParams = hr.GetDatasetParameters(dataset);
            AssertColChunked(dsParams);
            SetDatasetParameters(dsParams);

            ReadChunk(dsParams, hr, readCol, outBuffer);
        });
    }

    private void ReadChunk(DatasetParameters dsParams, H5Reader hr, int readCol, Memory<T> outBuffer)
    {
        string dataset = dsParams.Name;
        int chunkIdx = ChunkIndex(dsParams.ChunkDimensions, readCol);
        // Column chunks lie along axis 1, so the first chunk coordinate is always 0.
        ChunkDescriptor dset = new(dataset, 0, chunkIdx);

        // This is the column offset within its chunk. Column 25 with chunks 10 wide gives chunk 2,
        // local column 5.
        int localCol = readCol - chunkIdx * (int)dsParams.ChunkDimensions[1];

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
                        s.ReadChunkDirect(dsetId, [0, chunkIdx], buf);
                    }
                });
            }
            else
            {
                using (H5DatasetID dsetId = hr.OpenDataset(dataset))
                {
                    hr.ReadChunkDirect(dsetId, [0, chunkIdx], buf);
                }
            }
            sw.Stop();
            _logger.LogDebug("{Dataset} chunk read in {Duration} ms.", dataset, sw.Elapsed.TotalMilliseconds);
        },
        chunkBuf =>
        {
            var outSpan = outBuffer.Span;
            var chnkSpan = chunkBuf.Span;

            //Copy out the column
            for (int row = 0; row < dsParams.Dimensions[0]; row++)
            {
                // Chunks are stored row-major, so each row advances by the chunk width, not the
                // dataset width.
                int startEl = row * (int)dsParams.ChunkDimensions[1];
                outSpan[row] = chnkSpan[startEl + localCol];
            }
        });
    }

    /// <summary>
    /// Asserts the following condition, throwing an exception if false.
    /// 1.) The dimensions of the 0th axis are equal to its corresponding chunk dimensions,
    /// indicating chunking by columns. 
    /// </summary>
    /// <param name="dsParams"></param>
    private void AssertColChunked(DatasetParameters dsParams)
    {
        // A dataset counts as column-chunked only when one chunk spans every row.
        if (dsParams.Dimensions[0] != dsParams.ChunkDimensions[0])
        {
            string e = $"{dsParams.Name} is not chunked by columns.";
            _logger.LogError(e);
            throw new Exception(e);
        }
    }

    /// <summary>
    /// Find the chunk index for the given column and chunk dimensions.
    /// </summary>
    /// <param name="chunkDims"></param>
    /// <param name="colIdx"></param>
    /// <returns></returns>
    private static int ChunkIndex(long[] chunkDims, int colIdx)
    {
        // For non-negative columns this gives the same result as integer division.
        return (int)Math.Floor(colIdx / (double)chunkDims[1]);
    }

    private static bool IsOOB(long[] dsetDims, int colIdx)
    {
        return colIdx >= dsetDims[1] || colIdx < 0;
    }

    public void Dispose()
    {
        _wrapper.Dispose();
    }
}
