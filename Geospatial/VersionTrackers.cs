/*
 * Tracks version numbers for spatial items and collections so callers can tell when geometry
 * changed, and lets a version be held fixed during work. Freezer and CollectionVersionTracker
 * snapshot a version on the first freeze and keep a nesting count; while it is nonzero the
 * collection tracker returns the snapshot. FreezeHandle pairs FreezeOne with ThawOne through
 * IDisposable. VersionTracker gives replacement items versions above the ones they replace, and
 * CollectionVersionTracker adds deleted items' versions into a running store so a collection's
 * summed version still changes after removals.
 */
using CommunityToolkit.HighPerformance;
using System.Linq;
using System.Threading;
using Utility;

namespace Geospatial;

public struct Freezer
{
    public int FrozenCount;
    public long FrozenVersionXY;

    public bool IsFrozen => FrozenCount != 0;

    /// <summary>
    /// FrozenVersionXY is captured only when the count is zero, so nested freezes keep the first
    /// snapshot.
    /// </summary>
    public void FreezeOne<T>(T item) where T : ISpatialVersion
    {
        if (FrozenCount == 0)
        {
            FrozenVersionXY = item.VersionXY;
        }
        Interlocked.Increment(ref FrozenCount); // atomic
    }

    /// <summary>
    /// Each call should follow a matching FreezeOne.
    /// </summary>
    public void ThawOne()
    {
        Interlocked.Decrement(ref FrozenCount); // atomic
    }
}

public class FreezeHandle : IDisposable
{
    private ISpatialVersion _item;
    private bool _isDisposed;

    public FreezeHandle(ISpatialVersion item)
    {
        _item = item;
        _item.FreezeOne();
    }

    ~FreezeHandle()
    {
        Dispose(false);
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Only an explicit Dispose thaws; the finalizer passes false and does nothing, so an
    /// undisposed handle leaves the item frozen. _isDisposed keeps repeated Dispose calls from
    /// thawing twice.
    /// </summary>
    private void Dispose(bool disposing)
    {
        if (!_isDisposed && disposing)
        {
            _item.ThawOne();
            _isDisposed = true;
        }
    }
}

public static class ISpatialVersionHelpers
{
    /// <summary>
    /// Meant for using blocks: the item is frozen on return and thawed when the handle is disposed.
    /// </summary>
    public static FreezeHandle FreezeSafely(this ISpatialVersion item) => new FreezeHandle(item);
}

public struct VersionTracker
{
    public const long InitialVersion = Geospatial.CollectionVersionTracker.InitialVersion;
    private long _versionStore;

    /// <summary>
    /// Looks at the version of an existing element, and ensures a new element has a new version.
    /// This is useful when the code is swapping an item into an existing item, but the old the item
    /// should be discarded and created anew, effectivley.
    /// It assigns the new item reference to an index in an array.
    /// </summary>
    public void Assign<T>(ref T currentItem, T newValue) where T : IMutableSpatialVersion
    {
        if (ReferenceEquals(currentItem, newValue))
        {
            return;
        }
        // A default struct has a zero store; it is set to InitialVersion on first use here and in
        // GetVersion.
        if (_versionStore == 0)
        {
            _versionStore = InitialVersion;
        }
        // Removing an item remembers one past its version: removing a version-5 item leaves the
        // store at 6, and an item later assigned into the empty slot gets 7.
        if (newValue == null)
        {
            _versionStore = currentItem.VersionXY + 1;
        }
        else
        {
            if (currentItem == null)
            {
                newValue.ForceSetVersion(_versionStore + 1);
            }
            else
            {
                newValue.ForceSetVersion(currentItem.VersionXY + 1);
            }
            // After a replacement the version lives on the new item, so the store returns to its
            // starting value.
            _versionStore = InitialVersion;
        }
        currentItem = newValue;
    }

    public long GetVersion(ISpatialVersion currentItem)
    {
        if (_versionStore == 0)
        {
            _versionStore = InitialVersion;
        }
        // An empty slot reports the store, which after a removal is above the removed item's
        // version.
        return (currentItem == null) ? _versionStore : currentItem.VersionXY;
    }
}

/// <summary>
/// The collection version is the sum of item versions, nulls counting as InitialVersion, plus
/// _versionStore, which absorbs deletions. Example: items at 3 and 4 with the store at 1 give 8;
/// deleting the 4 adds 5 to the store, so the remaining 3 plus 6 gives 9, a new value.
/// </summary>
public struct CollectionVersionTracker
{
    /// <summary>
    /// Lists with at least this many items are summed in parallel by GetVersion.
    /// </summary>
    const int ParallelVersionCheckThreshold = 50000;
    private bool IsFrozen => _frozenCount != 0;
    private long _frozenVersion = 0;
    private int _frozenCount = 0;

    /// <summary>
    /// The first freeze snapshots GetVersion of the given items; nested freezes only bump the
    /// count. While frozen, every GetVersion overload taking items returns that snapshot whatever
    /// is passed.
    /// </summary>
    public void FreezeOne<T>(in IEnumerable<T> items) where T : ISpatialVersion
    {
        if (_frozenCount == 0)
        {
            _frozenVersion = GetVersion(items);
        }
        Interlocked.Increment(ref _frozenCount); // atomic
    }

    public void FreezeOne<T>(in IReadOnlyList<T> items) where T : ISpatialVersion
    {
        if (_frozenCount == 0)
        {
            _frozenVersion = GetVersion(items);
        }
        Interlocked.Increment(ref _frozenCount); // atomic
    }

    public void FreezeOne<T>(in T item) where T : ISpatialVersion
    {
        if (_frozenCount == 0)
        {
            _frozenVersion = GetVersion(item);
        }
        Interlocked.Increment(ref _frozenCount); // atomic
    }

    public void ThawOne()
    {
        Interlocked.Decrement(ref _frozenCount);
    }




    public const long InitialVersion = 1;
    private long _versionStore = InitialVersion;

    public CollectionVersionTracker()
    {
        _versionStore = InitialVersion;
    }

    public void OnDeleted(ISpatialVersion item)
    {
        var deletionChange = GetDeletionIncrement(item);
        Interlocked.Add(ref _versionStore, deletionChange);
    }

    private static long GetDeletionIncrement(ISpatialVersion item)
    {
        // A null item contributes InitialVersion, matching how GetVersion counts nulls.
        return (item == null) ? InitialVersion : item.VersionXY + 1;
    }

    public void OnDeleted<T>(in IEnumerable<T> items) where T : ISpatialVersion
    {
        var deletionChange = items.Sum(item => GetDeletionIncrement(item));
        Interlocked.Add(ref _versionStore, deletionChange);
    }

    public void OnDeleted<T>(in IReadOnlyList<T> items) where T : ISpatialVersion
    {
        var deletionChange = 0L;
        for (int i = 0; i < items.Count; i++)
        {
            deletionChange += GetDeletionIncrement(items[i]);
        }
        Interlocked.Add(ref _versionStore, deletionChange);
    }

    /// <summary>
    /// Adds one per call, or count in the overload below, without looking at any item.
    /// </summary>
    public void OnDeleted()
    {
        Interlocked.Increment(ref _versionStore);
    }

    public void OnDeleted(long count)
    {
        Interlocked.Add(ref _versionStore, count);
    }

    public long GetVersion<T>(in IEnumerable<T> items) where T : ISpatialVersion
    {
        if (IsFrozen)
        {
            return _frozenVersion;
        }
        return items.Sum(i => i == null ? InitialVersion : i.VersionXY) + _versionStore;
    }

    public long GetVersion<T>(IReadOnlyList<T> items) where T : ISpatialVersion
    {
        if (IsFrozen)
        {
            return _frozenVersion;
        }
        long sum = 0;
        if (items.Count < ParallelVersionCheckThreshold)
        {
            for (int i = 0; i < items.Count; i++)
            {
                sum += items[i]?.VersionXY ?? InitialVersion;
            }
        }
        else
        {
            // trackAllValues is true so each thread's partial sum can be read back through Values
            // after the loop.
            var localSums = new ThreadLocal<long>(true);
            Utility.Parallel.SmartFor(items.Count, (start, end) =>
            {
                long threadSum = localSums.Value;
                // The range handed to the callback is treated as inclusive of end.
                for (int i = start; i <= end; i++)
                {
                    threadSum += items[i]?.VersionXY ?? InitialVersion;
                }
                localSums.Value = threadSum;
            }, ParallelVersionCheckThreshold);
            for (int i = 0; i < localSums.Values.Count; i++)
            {
                sum += localSums.Values[i];
            }
        }
        return sum + _versionStore;
    }

    public long GetVersion<T>(in T item) where T : ISpatialVersion
    {
        if (IsFrozen)
        {
            return _frozenVersion;
        }
        var i = item;
        return (i == null ? InitialVersion : i.VersionXY) + _versionStore;
    }

    /// <summary>
    /// Returns only the store, without item versions, and ignores any freeze.
    /// </summary>
    public long GetVersion()
    {
        return _versionStore;
    }
}
