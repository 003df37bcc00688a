using H5Assist.VB;
using H5Assist.Chunking.VB;
using Microsoft.Extensions.Logging;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using Utility.Extensions;
using Utility.Logging;

namespace H5Assist.Caching.VB
{
    /// <summary>
    /// <para>
    /// A chunking cache that holds individual pieces of HDF5 datasets. 
    /// </para>
    /// <para>
    /// Each dataset is considered to be chunked into the chunk-sizes specified. Successive dataset data reads will cache
    /// the chunks that were read. Upon cache overload (sum of sizes of all chunks held for a dataset is beyond cache size setting), 
    /// half the chunks will be evicted from cache based on age (least used will be removed).
    /// </para>
    /// </summary>
    /// <typeparam name="T">The HDF5 data type being read.</typeparam>
    /// <typeparam name="ChunkType">The type of the chunk to cache</typeparam>
    public abstract class H5Cache<T, ChunkType> : IH5Cache where T : struct where ChunkType : Chunk<T>
    {
        #region Fields

        /// <summary>
        /// The logger is created once per cache instance under the "H5Cache" category.
        /// </summary>
        protected readonly ILogger _logger = LogHelper.GetLogger("H5Cache");

        protected string _filename;
        protected H5Reader? _h5r;
        protected bool _openFileOnDemand;
        protected DateTime _filedate;
        protected List<DatasetParameters> _datasetParameters;
        public const float CACHE_EVICTION_FRAC = 0.5f;
        /// <summary>
        /// This is the unmanaged size of one element. It is used to turn chunk element counts into
        /// bytes for the cache budget.
        /// </summary>
        protected readonly int SizeOfT = Marshal.SizeOf<T>(default(T));

        #endregion Fields

        #region Cache

        /// <summary>
        /// There is one dictionary per dataset, keyed by chunk index. Its position must match the
        /// dataset's position in _datasetParameters, so both lists are appended together and
        /// cleared together.
        /// </summary>
        protected List<ConcurrentDictionary<int, ChunkType>> Cache;

        /// <summary>
        /// List of lists of objects for thread-locking over each chunk per dataset in a thread safe way.
        /// </summary>
        protected List<List<object>> CacheChunkLocks;

        /// <summary>
        /// Size of the cash allocated for each added dataset in MB. Default is 25 MB.
        /// </summary>
        public float CacheSizePerDataset { get; set; } = 25;

        #endregion Cache

        #region Constructors

        protected H5Cache(H5Reader h5r)
        {
            _h5r = h5r;
            _filename = h5r.Filename;
            _filedate = File.GetLastWriteTime(_filename);
            _openFileOnDemand = false;
            _datasetParameters = new List<DatasetParameters>();
            Cache = new List<ConcurrentDictionary<int, ChunkType>>();
            CacheChunkLocks = new List<List<object>>();
        }

        protected H5Cache(string filename)
        {
            _filename = filename;
            _filedate = File.GetLastWriteTime(_filename);
            _openFileOnDemand = true;
            _datasetParameters = new List<DatasetParameters>();
            Cache = new List<ConcurrentDictionary<int, ChunkType>>();
            CacheChunkLocks = new List<List<object>>();
        }

        #endregion Constructors

        #region Abstract methods

        protected abstract int GetNumDimensionsExpected();
        protected abstract int ComputeBytesPerChunk(long[] chunkDims);
        public abstract void EnsureDataset(string dset, bool pinned = false);
        

        #endregion Abstract methods

        #region Properties

        public string Filename { get { return _filename; } }

        public List<string> Datasets
        {
            get
            {
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.Name).ToList();
                }
            }
        }

        public List<long[]> DatasetChunkDimensions
        {
            get
            {
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.ChunkDimensions).ToList();
                }
            }
        }

        public List<long[]> DatasetDimensions
        {
            get
            {
                lock (_datasetParameters)
                {
                    return _datasetParameters.Select(param => param.Dimensions).ToList();
                }
            }
        }

        #endregion Properties

        #region Operations

        protected int GetNumChunksAllowed(int dsetIndex)
        {
            // A pinned dataset has no chunk limit, so eviction never removes its chunks.
            if (_datasetParameters[dsetIndex].Pinned)
                return int.MaxValue;

            // The cache budget is CacheSizePerDataset megabytes divided by the bytes in one chunk,
            // rounded up and never below one chunk. For example, 25 MB with 4 MB chunks gives
            // ceil(26214400 / 4194304) = 7 chunks.
            int numChunksAllowed = Math.Max(1, Convert.ToInt32(Math.Ceiling((double)((CacheSizePerDataset * 1024 * 1024) / _datasetParameters[dsetIndex].BytesPerChunk))));
            return numChunksAllowed;
        }

        protected void AddFileInternal(H5Reader hr, string dset, bool chunkedByRows, bool pinned = false)
        {   
            // dataset must exist
            if (!hr.ExistsAsDataset(dset))
                throw new ArgumentException($"{dset} does not exist in {hr.Filename.InDoubleQuotes()}");

            var param = new DatasetParameters
            {
                Name = dset,
                ChunkDimensions = hr.GetChunkSize(dset),
                Dimensions = hr.GetDatasetDimensions(dset)
            };

            // Validation can change param.ChunkDimensions, so the byte size is computed only after
            // it.
            if (!ValidateDatasetDimensions(param))
                throw new Exception($"Dataset {dset} had incorrect dimensions.");

            // This must run after validation, because validation may replace ChunkDimensions with
            // the full dimensions.
            param.BytesPerChunk = ComputeBytesPerChunk(param.ChunkDimensions);
            param.Pinned = pinned;

            lock (_datasetParameters)
            {
                _datasetParameters.Add(param);
            }

            // add new concurrent dict dataset caches
            Cache.Add(new ConcurrentDictionary<int, ChunkType>());

            // add object lock arrays per dataset
            CacheChunkLocks.Add(new List<object>());

            // create col chunks locks per dataset
            if (chunkedByRows)
            {
                // This creates one lock object per row chunk, rounding up so a partial last chunk
                // still gets a lock. For example, 1000 rows in chunks of 300 gives 4 locks.
                for (int i = 0; i < Math.Ceiling((double)param.Dimensions[0] / param.ChunkDimensions[0]); i++)
                    CacheChunkLocks[CacheChunkLocks.Count - 1].Add(new object());
            }
            else
            {
                // This creates one lock object per column chunk, rounding up so a partial last
                // chunk still gets a lock.
                for (int i = 0; i < Math.Ceiling((double)param.Dimensions[1] / param.ChunkDimensions[1]); i++)
                    CacheChunkLocks[CacheChunkLocks.Count - 1].Add(new object());
            }
        }

        protected bool ValidateDatasetDimensions(DatasetParameters param)
        {
            // dataset dimensions should match the expected dimensionality
            if (param.Dimensions.Length != GetNumDimensionsExpected())
                return false;

            // chunk dimensions should match dimensionality, if not, use dimensions instead (no chunking)
            if (param.ChunkDimensions is null || param.ChunkDimensions.Length != GetNumDimensionsExpected() || param.ChunkDimensions.Any(v => v == 0))
                param.ChunkDimensions = param.Dimensions;
         
            return true;
        }

        public virtual int GetIndex(string dataset)
        {
            // This is a linear search by name. The returned position indexes Cache,
            // CacheChunkLocks and _datasetParameters alike.
            for (int i = 0; i < _datasetParameters.Count; i++)
            {
                if (_datasetParameters[i].Name == dataset)
                {
                    return i;
                }
            }

            throw new ArgumentException($"Dataset {dataset} was not found.");
        }

        protected void CleanIfNeeded(int dsetIndex)
        {
            // The count is read before the cache lock is tried, so it may be slightly stale by the
            // time it is compared.
            int numChunks = Cache[dsetIndex].Count;

            // see if caching is limited by number of chunks at all, much easier
            int numChunksAllowed = GetNumChunksAllowed(dsetIndex);

            // cache is over limit
            bool found = false;
            try
            {
                // This is a non-blocking try. If another thread is already evicting this dataset,
                // this caller skips eviction rather than waiting.
                Monitor.TryEnter(Cache[dsetIndex], ref found);
                if (found)
                {
                    if (numChunks <= numChunksAllowed)
                    {
                        return;
                    }

                    // This flag is set before the active-thread check, so other threads can see
                    // that eviction is pending.
                    _datasetParameters[dsetIndex].EvictionActive = true;

                    // wait for no threads to be in the critical path anymore
                    // once this eviction attempt gets the lock,
                    // the other threads will never be able to access the patched cache until we're done evicting,
                    // since eviction only happens when cache lock is taken.
                    if (_datasetParameters[dsetIndex].ActiveThreadCount != 0)
                        return;

                    // determine the oldest (least used) chunks and remove them
                    int numToRemove = Convert.ToInt32(numChunks * CACHE_EVICTION_FRAC);

                    // clip
                    numToRemove = Math.Min(numChunks, Math.Max(1, numToRemove));

                    var oldest = new List<int>();
                    // The entries are snapshotted to an array before sorting, because other
                    // threads may add chunks during the sort. The least recently accessed chunks
                    // come first.
                    foreach (var chunkIndex in Cache[dsetIndex].ToArray().OrderBy(s => s.Value.GetLastAccessedDate()).Take(numToRemove).Select(kvp => kvp.Key))
                        oldest.Add(chunkIndex);

                    // remove as many as specified
                    for (int i = 0; i < oldest.Count; i++)
                    {
                        // Each removal takes the same per-chunk lock that Item uses, so a chunk
                        // cannot be removed while a reader holds its lock.
                        lock (CacheChunkLocks[dsetIndex][oldest[i]])
                        {
                            Cache[dsetIndex].TryRemove(oldest[i], out _);
                        }
                    }

                    _datasetParameters[dsetIndex].EvictionActive = false;
                }
            }
            finally
            {
                if (found) Monitor.Exit(Cache[dsetIndex]);
            }
        }

        /// <summary>
        /// If the file has been changed since the last time the cache was used, clear the cache first.
        /// </summary>
        public void VerifyFileDate()
        {
            DateTime CurrentDate = File.GetLastWriteTime(_filename);
            // Any difference in the write time, including an older one, counts as a change.
            if (CurrentDate != _filedate)
            {
                Clear();
                _filedate = CurrentDate;
            }
        }

        /// <summary>
        /// Clears the entire cache.
        /// </summary>
        public void Clear()
        {
            // This drops every dataset registration as well as the data. Callers must call
            // EnsureDataset again before using any dataset index.
            lock (Cache)
            {
                Cache.Clear();
                CacheChunkLocks.Clear();
                lock (_datasetParameters)
                {
                    _datasetParameters.Clear();
                }
            }
            // The stored write time is refreshed so the next VerifyFileDate does not clear again
            // for the same file state.
            _filedate = File.GetLastWriteTime(_filename);
        }

        #endregion Operations
    }

    #region 2D cache operations
    /// <summary>
    /// An abstract type that can be derived to implement the two 2D cache types, which are distinguished by their fetch strategies.
    /// <para>
    /// Each dataset is considered to be chunked into the chunk-sizes specified. Successive dataset data reads will cache
    /// the chunks that were read. Upon cache overload (sum of sizes of all chunks held for a dataset is beyond cache size setting), 
    /// half the chunks will be evicted from cache based on age (least used will be removed).
    /// </para>
    /// </summary>
    /// <typeparam name="T">The data type being cached.</typeparam>
    public abstract class H5Cache2D<T> : H5Cache<T, Chunk2D<T>> where T : struct
    {
        #region Constructors

        public H5Cache2D(H5Reader h5r) : base(h5r) { }
        public H5Cache2D(string filename) : base(filename) { }

        #endregion Constructors

        #region Abstract methods

        /// <summary>
        /// Retrieve an item from the cache that is addressed as the <paramref name="dsetIndex"/>-th dataset, and the i-th column or row <paramref name="itemIndex"/>.
        /// </summary>
        /// <param name="dsetIndex">Index of the dataset to retrieve from.</param>
        /// <param name="itemIndex">The index to the item to return.</param>
        /// <returns>The column or row of data.</returns>
        public abstract T[] Item(int dsetIndex, int itemIndex);
        #endregion Abstract methods

        #region Operations
        protected override int ComputeBytesPerChunk(long[] chunkDims)
        {
            // This is the number of bytes in one chunk: chunk rows times chunk columns times the
            // element size. For example, 100 by 50 chunks of double give 100 * 50 * 8 = 40000
            // bytes.
            return (int)(chunkDims[0] * chunkDims[1]) * SizeOfT;
        }

        protected override int GetNumDimensionsExpected()
        {
            return 2;
        }
        #endregion Operations
    }
    #endregion 2D cache operations

    #region Column cache
    /// <summary>
    /// Caching mechanism for the column dimension (columns are cached as a chunks). Dimensions must be 2D.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class H5ColumnCache<T> : H5Cache2D<T> where T : struct
    {
        public H5ColumnCache(H5Reader h5r) : base(h5r)
        {
        }

        public H5ColumnCache(string filename) : base(filename)
        {
        }

        #region Operators

        /// <summary>
        /// Determines if the dataset is already in the cache. If not, reads it and caches it.
        /// </summary>
        /// <param name="dset"></param>
        public override void EnsureDataset(string dset, bool pinned = false)
        {
            // Locking on Cache makes the contains check and the add one step, so two threads
            // cannot register the same dataset twice.
            lock (Cache)
            {
                // if the dataset has not been photocopied, do so now
                if (!Datasets.Contains(dset))
                {
                    if (_openFileOnDemand)
                    {
                        using var hr = new H5Reader(_filename);
                        AddFileInternal(hr, dset, false, pinned);
                    }
                    else
                    {
                        AddFileInternal(_h5r, dset, false, pinned);
                    }
                }
            }
        }
        /// <summary>
        /// Override to return the column at the specified index.
        /// </summary>
        /// <param name="dataset">Dataset in question</param>
        /// <param name="readCol">Index of column value to retrieve</param>
        public T[] EnsureGetColumn(string dataset, int readCol)
        {
            EnsureDataset(dataset, false);
            return Item(GetIndex(dataset), readCol);
        }

        /// <summary>
        /// Determines if the column is already in the cache, otherwise reads, parses, and adds it to the cache.
        /// </summary>
        /// <param name="dsetIndex">Index of dataset to retrieve.</param>
        /// <param name="columnIndex">Column to retrieve.</param>

        public override T[] Item(int dsetIndex, int columnIndex)
        {
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            long[] dims = _datasetParameters[dsetIndex].Dimensions;

            // see if the index is OOB
            if (IsOOB(dims, columnIndex))
                throw new IndexOutOfRangeException(nameof(columnIndex));

            // compute the number if rows in the column
            int rows = (int)dims[0];

            // compute how many columns exist in the dataset
            int cols = (int)dims[1];

            // get number of columns in one chunk
            int colsPerChunk = (int)chunkDims[1];

            // determine which chunk contains this column
            int chunkIndex = ChunkIndex(chunkDims, columnIndex);

            Chunk2D<T>? parsed;
            // is the column you're looking for cached?
            // retrieve from or instate into the cache
            lock (CacheChunkLocks[dsetIndex][chunkIndex])
            {
                // The lookup runs under the per-chunk lock, so only one thread reads a missing
                // chunk from the file.
                if (Cache[dsetIndex].TryGetValue(chunkIndex, out parsed))
                {
                    return parsed.GetLine(columnIndex);
                }

                string dset = _datasetParameters[dsetIndex].Name;
                // The read starts at the chunk boundary, so the whole chunk is cached and not just
                // the one requested column.
                int colOffset = (chunkIndex * colsPerChunk);
                // The last chunk can be narrower than the others. For example, 10 columns in
                // chunks of 4 gives 2 columns for chunk 2.
                int numCols = Convert.ToInt32(Math.Min(cols - colOffset, colsPerChunk));
                var buffer = new T[rows, numCols];
                if (_openFileOnDemand)
                {
                    using var hr = new H5Reader(_filename);
                    hr.ReadColumns(dset, colOffset, numCols, ref buffer);
                }
                else
                {
                    _h5r.ReadColumns(dset, colOffset, numCols, ref buffer);
                }
                parsed = Chunk2D<T>.ParseColumns(buffer, colOffset);
                Cache[dsetIndex].TryAdd(chunkIndex, parsed);
                // clean up cache here, if needed
                CleanIfNeeded(dsetIndex);
                return parsed.GetLine(columnIndex);
            }
        }

        /// <summary>
        /// This gives the chunk that holds a column. For example, column 9 with 4 columns per chunk
        /// falls in chunk 2.
        /// </summary>
        private int ChunkIndex(long[] chunkDims, int colIdx) => (int)Math.Floor((double)colIdx / chunkDims[1]);
        private bool IsOOB(long[] dsetDims, int colIdx) => colIdx >= dsetDims[1] || colIdx < 0;

        #endregion Operators
    }

    #endregion Column cache

    #region Row cache

    /// <summary>
    /// Caching mechanism for the row dimension (rows are cached as a chunks). Dimensions must be 2D.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class H5RowCache<T> : H5Cache2D<T> where T : struct
    {
        public H5RowCache(H5Reader h5r) : base(h5r) { }
        public H5RowCache(string filename) : base(filename) { }

        /// <summary>
        /// Pinning first marks the dataset so it is never evicted, then reads every row so that all
        /// chunks are loaded.
        /// </summary>
        public void PinDataset(string dataset)
        {
            EnsureDataset(dataset, true);
            var index = GetIndex(dataset);
            var param = _datasetParameters[index];
            for (int i = 0; i < param.Dimensions[0]; i++)
                Item(index, i);
        }

        /// <summary>
        /// Determines if the dataset is already in the cache. If not, reads it and caches it.
        /// </summary>
        /// <param name="dset"></param>
        public override void EnsureDataset(string dset, bool pinned = false)
        {
            lock (Cache)
            {
                // if the dataset has not been photocopied, do so now
                if (!Datasets.Contains(dset))
                {
                    if (_openFileOnDemand)
                    {
                        using var hr = new H5Reader(_filename);
                        AddFileInternal(hr, dset, true, pinned);
                    }
                    else
                    {
                        AddFileInternal(_h5r, dset, true, pinned);
                    }
                }
                else
                {
                    // A dataset that is already registered can be pinned later, but it is never
                    // unpinned here.
                    if (pinned)
                    {
                        // ok, it's been pinned, go back and pin it
                        var index = GetIndex(dset);
                        _datasetParameters[index].Pinned = true;
                    }
                }
            }
        }

        /// <summary>
        /// Override to return the row at the specified index.
        /// </summary>
        /// <param name="dataset">Dataset in question</param>
        /// <param name="readRow">Index of row value to retrieve</param>
        public T[] EnsureGetRow(string dataset, int readRow)
        {
            EnsureDataset(dataset);
            return Item(GetIndex(dataset), readRow);
        }

        /// <summary>
        /// Determines if the row is already in the cache, otherwise, will read, parse, and add it to the cache.
        /// </summary>
        /// <param name="dsetIndex">Index of dataset to read from.</param>
        /// <param name="rowIndex">Row index to retrieve.</param>
        public override T[] Item(int dsetIndex, int rowIndex)
        {
            long[] chunkDims = _datasetParameters[dsetIndex].ChunkDimensions;
            long[] dims = _datasetParameters[dsetIndex].Dimensions;

            // see if the index is OOB
            if (IsOOB(dims, rowIndex))
                throw new IndexOutOfRangeException(nameof(rowIndex));

            // compute how many columns exist in the row
            int numColsOfItem = (int)dims[1];

            // compute how many rows exist in the dataset
            int rows = (int)dims[0];

            // get number of rows in one chunk
            int rowsPerChunk = (int)chunkDims[0];

            // determine which chunk contains this row
            int chunkIndex = ChunkIndex(chunkDims, rowIndex);

            Chunk2D<T>? parsed;
            // is the row you're looking for cached?
            // retrieve from or instate into the cache
            lock (CacheChunkLocks[dsetIndex][chunkIndex])
            {
                if (Cache[dsetIndex].TryGetValue(chunkIndex, out parsed))
                {
                    return parsed.GetLine(rowIndex);
                }

                var sw = System.Diagnostics.Stopwatch.StartNew();
                string dset = _datasetParameters[dsetIndex].Name;
                int rowOffset = chunkIndex * rowsPerChunk; // start fetching at the chunk boundary, not at rowIndex.
                // The last chunk may hold fewer rows than rowsPerChunk. For example, 10 rows in
                // chunks of 4 gives 2 rows for chunk 2.
                int numRows = Convert.ToInt32(Math.Min(rows - rowOffset, rowsPerChunk));
                var buffer = new T[numRows, numColsOfItem];
                if (_openFileOnDemand)
                {
                    using var hr = new H5Reader(_filename);
                    hr.ReadRows(dset, rowOffset, numRows, ref buffer);
                }
                else
                {
                    _h5r.ReadRows(dset, rowOffset, numRows, ref buffer);
                }
                parsed = Chunk2D<T>.ParseRows(buffer, rowOffset);
                Cache[dsetIndex].TryAdd(chunkIndex, parsed);
                // clean up cache here, if needed
                CleanIfNeeded(dsetIndex);
                var ret = parsed.GetLine(rowIndex);
                sw.Stop();
                _logger.LogDebug("{Dataset}:{Chunk} read into cache: {Duration} ms.", _datasetParameters[dsetIndex].Name, chunkIndex, sw.Elapsed.TotalMilliseconds);
                return ret;
            }
        }

        /// <summary>
        /// This gives the chunk that holds a row. For example, row 7 with 3 rows per chunk falls in
        /// chunk 2.
        /// </summary>
        private int ChunkIndex(long[] chunkDims, int rowIdx) => (int)Math.Floor((double)rowIdx / chunkDims[0]);
        private bool IsOOB(long[] dsetDims, int rowIdx) => rowIdx >= dsetDims[0] || rowIdx < 0;
    }
    #endregion Row cache
}
