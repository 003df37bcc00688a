using H5Assist.Identifiers;
using Utility.Logging;
using Utility.Memory;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Linq;
using CommunityToolkit.HighPerformance;

namespace H5Assist.Caching;

///<summary>
///Class supports consumers appending rows to a dataset.
///Uses a buffer of 1 chunk where the next chunk has a chunk dimension of 0,
///(i.e. the chunk dimension will grow in 1 chunk increments)
/// </summary>
/// <typeparam name="T"></typeparam>
public class H5AppendCache<T> : IDisposable where T : unmanaged
{
    /// <summary>
    /// Rows are appended into a single in-memory chunk buffer. The chunk is written directly to
    /// disk once its last row is filled, and Flush writes any partial chunk.
    /// </summary>
    private readonly ILogger _logger = LogHelper.GetLogger("H5AppendCache");

    private readonly H5Writer _writer;
    private readonly H5DatasetID _dset;

    private readonly int _ncols;
    private readonly int _nRowsPerChunk;
    private readonly int _nElementsPerChunk;

    ///<summary>
    ///Writer flushes values to disk when the last row of the chunk is written.
    ///All other rows (see remainingChunkValues) are written when Flush() is called.
    ///</summary>
    private readonly Memory<T> _inProgressChunk;

    private readonly ArrayCacheManager<int, T> _chunkCache =
        new ArrayCacheManager<int, T>();
    private readonly object _lock = new object();

    ///<summary>
    ///The number of rows added to this file since instantiation
    ///</summary>
    private int _rowCount = 0;

    public H5AppendCache(H5Writer writer, string dataset, int nRowsPerChunk, int nColumns)
    {
        _writer = writer;
        _dset = writer.CreateAndOpen2dExtendibleDataset<T>(dataset, nRowsPerChunk, nColumns);

        _nRowsPerChunk = nRowsPerChunk;
        _ncols = nColumns;
        _nElementsPerChunk = _nRowsPerChunk * _ncols;
        _inProgressChunk = new T[_nElementsPerChunk];
    }

    public void AddRow(Memory<T> data)
    {
        lock (_lock)
        {
        // The chunk index and local row are computed before _rowCount is incremented. With 10 rows
        // per chunk, row 23 goes to chunk 2, local row 3.
        int chunkIdx = ChunkIndex(_rowCount);

        int row = (_rowCount % _nRowsPerChunk);
        // The row is copied into the buffer before the readiness check so that the committed chunk
        // includes it.
        data.CopyTo(SliceChunkLocalRow(_inProgressChunk, row));

        if (IsChunkReadyToWrite())
        {
            lock (_lock)
            {
                // The new extent is _rowCount + 1 because the current row is not yet counted.
                CommitChunk(chunkIdx, _rowCount + 1);
            }
        }

        // The count is incremented inside the lock with the buffer write. GetRow relies on rechecking the count under
        // the lock.
        _rowCount++;
        }
    }

    private void EnsureDatasetExtents(int rowCount)
    {
        _writer.SetExtent(_dset, [rowCount, _ncols]);
        _logger.LogDebug("Setting {DatasetName} extents: [{Rows}, {Columns}]", _dset.DatasetName, rowCount, _ncols);
    }

    private void CommitChunk(int chunkR, int rowCount)
    {
        // A copy of the finished chunk is kept in the read cache so GetRow can serve committed
        // rows without a disk read.
        _chunkCache.Touch(chunkR, _nElementsPerChunk, (mem) =>
        {
            _inProgressChunk.CopyTo(mem);
        });

        //Extend the dataset prior to the write. This is required by HDF.
        EnsureDatasetExtents(rowCount);
        int[] chunkIdx = [chunkR, 0];
        _writer.WriteChunkDirect(_dset, chunkIdx, _inProgressChunk);
        _logger.LogDebug("{Dataset}: Chunk {ChunkIndex} flushed to disk.", _dset.DatasetName, chunkR);
    }

    private bool IsChunkReadyToWrite()
    {
        //Last row of the chunk
        return _rowCount % _nRowsPerChunk == _nRowsPerChunk - 1;
    }

    /// <summary>
    /// outBuffer must hold at least _ncols elements. Only rows already added can be read.
    /// </summary>
    public void GetRow(int row, Memory<T> outBuffer)
    {
        if (row >= _rowCount) throw new ArgumentOutOfRangeException("row");

        int readChunk = ChunkIndex(row);
        int lastRowWrittenChunk = ChunkIndex(_rowCount);
        // Despite its name, this is the first absolute row of the chunk. Row 23 with 10 rows per
        // chunk gives 20, so startEl is 3 * _ncols.
        int localRow = readChunk * _nRowsPerChunk;
        int startEl = ((row - localRow) * _ncols);

        //Chunk has not been written yet, we'll read from the in progress buffer.
        if (readChunk == lastRowWrittenChunk)
        {
            //The following while statement attempts to address the edge case where
            // 1. We get a call to AddRow() polls the lock object
            // 2. Immediately afterwards we get a call to GetRow(), which also polls the lock.
            // AddRow() is first to the lock, and successfully writes.
            // GetRow(), now with the lock, attempts to read from disk (because the expectation is that it hasn't been written yet, but has been),
            //  it would fail to find the row.
            // As such, if we are in this block, we have the lock, so the critical section can be recalculated, and if it hasn't changed,
            // we can safely read it out of _inProgressChunk.
            lock (_lock)
            {
                lastRowWrittenChunk = ChunkIndex(_rowCount);
                if (readChunk == lastRowWrittenChunk)
                {
                    _inProgressChunk.Slice(startEl, _ncols).CopyTo(outBuffer);
                    return;
                }
                else
                {
                    _logger.LogDebug("Cache fallthrough - AddRow appended while attempting to read this row.");
                }
            }
        }

        // Rows from committed chunks come from the cache and are loaded from disk on the first
        // miss.
        _chunkCache.BuildOrUseExisting(readChunk, _nElementsPerChunk, buf =>
        {
            int[] chunkIdx = [readChunk, 0];
            Stopwatch sw = Stopwatch.StartNew();
            _writer.ReadChunkDirect<T>(_dset, chunkIdx, buf);
            sw.Stop();
            _logger.LogDebug("{Dataset} Chunk {ChunkIndex} read in {Duration}.", _dset.DatasetName, readChunk, sw.Elapsed);
        }, 
        chunkBuf =>
        {
            chunkBuf.Slice(startEl, _ncols).CopyTo(outBuffer);
        });
    }


    /// <summary>
    /// Given the row index, return the chunk the row is contained in.
    /// </summary>
    /// <param name="rowIdx"></param>
    /// <returns></returns>
    private int ChunkIndex(int rowIdx)
    {
        // Integer division. Row 9 with 10 rows per chunk falls in chunk 0, and row 10 falls in
        // chunk 1.
        return rowIdx / _nRowsPerChunk;
    }

    private Memory<T> SliceChunkLocalRow(Memory<T> chunkBuf, int row)
    {
        int startEl = row * _ncols;
        return chunkBuf.Slice(startEl, _ncols);
    }

    /// <summary>
    /// For the given _absolute_ row and chunk number, calculate the local row offset.
    /// </summary>
    /// <param name="row"></param>
    /// <param name="chunkIdx"></param>
    /// <returns></returns>
    private int LocalChunkRow(int row, out int chunkIdx)
    {
        chunkIdx = ChunkIndex(row);
        int startRow = chunkIdx * _nRowsPerChunk;
        int localRow = row - startRow;
        return localRow;
    }

    /// <summary>
    /// Flush the in progress chunk.
    /// </summary>
    public void Dispose()
    {
        Flush();
        _dset.Dispose();
    }

    public void Flush()
    {
        // A local row of 0 means no partial chunk is pending, because full chunks were committed
        // in AddRow.
        int localChunkRow = LocalChunkRow(_rowCount, out int chunkIdx);

        //Has data.
        if (localChunkRow > 0)
        {
            //Zero pad the remaining values. HDF might do this, but should ensure it does.
            int inProgressBufferStart = localChunkRow * _ncols;
            Memory<T> remainingChunkValues = _inProgressChunk.Slice(inProgressBufferStart);
            remainingChunkValues.Span.Fill(default);

            // The extent is _rowCount, so the zero padding stays beyond the dataset's visible
            // rows.
            CommitChunk(chunkIdx, _rowCount);
        }
        _writer.Flush();
    }

}
