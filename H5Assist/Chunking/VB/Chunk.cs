namespace H5Assist.Chunking.VB;

/// <summary>
/// A cached piece of a dataset. The last access time lets a cache evict the least used pieces first.
/// </summary>
public abstract class Chunk<T> where T : struct
{
    private long _lastAccessedTicks;

    protected void UpdateLastAccessedDate() => Interlocked.Exchange(ref _lastAccessedTicks, DateTime.UtcNow.Ticks);

    public DateTime GetLastAccessedDate() => new DateTime(Interlocked.Read(ref _lastAccessedTicks), DateTimeKind.Utc);

    /// <summary>The footprint of the piece in bytes.</summary>
    public abstract int GetChunkSize();
}
