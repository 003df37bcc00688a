/*
 * Identifies one cached chunk by dataset name and its chunk coordinates on both axes, with
 * equality and hashing built from all three parts so it can serve as a cache key.
 */
using System;

namespace H5Assist.Caching;

public struct ChunkDescriptor : IEquatable<ChunkDescriptor>
{
    public readonly string Dataset;
    public readonly long ChunkIndex0;
    public readonly long ChunkIndex1;

    public ChunkDescriptor(string dset, long chunkIdx0, long chunkIdx1)
    {
        Dataset = dset;
        ChunkIndex0 = chunkIdx0;
        ChunkIndex1 = chunkIdx1;
    }

    public bool Equals(ChunkDescriptor other)
    {
        // String equality here is ordinal and case-sensitive, so dataset names differing only in
        // case give distinct keys.
        return Dataset == other.Dataset && ChunkIndex0 == other.ChunkIndex0 && ChunkIndex1 == other.ChunkIndex1;
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(Dataset, ChunkIndex0, ChunkIndex1);
    }

}
