/*
 * Contract for cache entries exposing a last-access time and an item size.
 */
namespace Utility.Memory;

public interface ITimedCacheItem
{
    public long LastAccessedTime { get; }
    public long ItemSize { get; }
}
