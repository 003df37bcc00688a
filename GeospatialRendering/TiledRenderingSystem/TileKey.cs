/*
 * Identifies a tile by integer pyramid level and tile index, with value equality over both. The
 * nested Comparer applies the same rule for hashed collections. When the static logging flag is
 * set, every construction records an allocation in a shared tracker.
 */
using Geospatial.Rasters;
using System.Diagnostics;
using Utility;

namespace Geospatial.Rendering.TiledRenderingSystem;

[DebuggerDisplay("{DebuggerDisplayString()}")]
public struct TileKey
{
    public class Comparer : IEqualityComparer<TileKey>
    {
        public bool Equals(TileKey x, TileKey y)
        {
            if (x.Level == y.Level)
            {
                return x.TileIndex.Equals(y.TileIndex);
            }
            return false;
        }

        public int GetHashCode(TileKey obj)
        {
            return obj.GetHashCode();
        }
    }

    private static bool _logAllocations;
    private static AllocationTracker? _tracker;

    public int Level { get; }
    public Pixel TileIndex { get; }
    public TileKey(int level, Pixel tileIndex)
    {
        Level = level;
        TileIndex = tileIndex;
        Initialize();
    }
    public void Initialize()
    {
        if (_logAllocations)
        {
            _tracker ??= new AllocationTracker();
            _tracker.LogAllocation();
        }
    }
    /// <summary>
    /// Only level and tile index are taken from the task, so tasks with different render states map
    /// to the same key.
    /// </summary>
    public TileKey(RenderTask task) : this((int)(task.PyramidLevel), task.TileIndex)
    {
        Initialize();
    }

    public override bool Equals(object obj)
    {
        if (obj is TileKey tk)
        {
            if (Level == tk.Level)
            {
                return TileIndex.Equals(tk.TileIndex);
            }
            return false;
        }
        return false;
    }

    private string DebuggerDisplayString()
    {
        return $"Level: {Level}, TileIndex: {TileIndex}";
    }
    public override int GetHashCode()
    {
        // Matches Equals: equal keys have equal level and index, and so equal hashes.
        return HashCode.Combine(Level, TileIndex);
    }
}
