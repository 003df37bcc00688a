using H5Assist.Chunking.VB;

namespace H5Assist.Caching.VB;

/// <summary>
/// Caches a 1-D dataset in lines: each line is one storage chunk of the dataset (the whole dataset when it is
/// not chunked), read on first use and evicted by age when the cache is over its size.
/// </summary>
public class H5Cache1D<T> : H5Cache<T, Chunk1D<T>> where T : struct
{
    public H5Cache1D(H5Reader h5r) : base(h5r) { }
    public H5Cache1D(string filename) : base(filename) { }

    protected override int GetNumDimensionsExpected() => 1;

    protected override int ComputeBytesPerChunk(long[] chunkDims) => (int)chunkDims[0] * SizeOfT;

    public override void EnsureDataset(string dset, bool pinned = false)
    {
        lock (Cache)
        {
            if (Datasets.Contains(dset))
            {
                if (pinned) _datasetParameters[GetIndex(dset)].Pinned = true;
                return;
            }
            if (_openFileOnDemand)
            {
                using var hr = new H5Reader(_filename);
                AddFileInternal(hr, dset, true, pinned);
            }
            else AddFileInternal(_h5r, dset, true, pinned);
        }
    }

    /// <summary>The line that holds value index valueIndex.</summary>
    public int GetLineIndex(int dsetIndex, int valueIndex) => (int)(valueIndex / _datasetParameters[dsetIndex].ChunkDimensions[0]);

    /// <summary>The values of line lineIndex; lineStart receives the value index of its first value.</summary>
    public T[] GetLineContaining(int dsetIndex, int lineIndex, ref int lineStart)
    {
        var param = _datasetParameters[dsetIndex];
        long count = param.Dimensions[0];
        int perLine = (int)param.ChunkDimensions[0];
        if (lineIndex < 0 || (long)lineIndex * perLine >= count) throw new IndexOutOfRangeException(nameof(lineIndex));

        lock (CacheChunkLocks[dsetIndex][lineIndex])
        {
            if (!Cache[dsetIndex].TryGetValue(lineIndex, out var chunk))
            {
                int start = lineIndex * perLine;
                int n = (int)Math.Min(perLine, count - start);
                T[] values = null;
                if (_openFileOnDemand)
                {
                    using var hr = new H5Reader(_filename);
                    hr.ReadRows(param.Name, start, n, ref values);
                }
                else _h5r.ReadRows(param.Name, start, n, ref values);
                chunk = new Chunk1D<T>(values, start);
                Cache[dsetIndex].TryAdd(lineIndex, chunk);
                CleanIfNeeded(dsetIndex);
            }
            lineStart = chunk.StartIndex;
            return chunk.GetLine();
        }
    }
}
