using System.Collections.Concurrent;

namespace H5Assist.Caching.VB;

/// <summary>
/// One row cache and one column cache per file and element type, shared by everything that reads the same
/// result files.
/// </summary>
public class CacheCollection : IH5Cache
{
    readonly ConcurrentDictionary<(string File, Type Type, bool Rows), IH5Cache> _caches = new();

    static string Key(string filename) => Path.GetFullPath(filename);

    public H5RowCache<T> GetRowCache<T>(string filename) where T : struct =>
        (H5RowCache<T>)_caches.GetOrAdd((Key(filename), typeof(T), true), _ => new H5RowCache<T>(filename));

    public H5ColumnCache<T> GetColumnCache<T>(string filename) where T : struct =>
        (H5ColumnCache<T>)_caches.GetOrAdd((Key(filename), typeof(T), false), _ => new H5ColumnCache<T>(filename));

    /// <summary>Clears every cache whose file changed on disk since it was last used.</summary>
    public void VerifyFileDate()
    {
        foreach (var c in _caches.Values) c.VerifyFileDate();
    }

    /// <summary>Empties every cache.</summary>
    public void Clear()
    {
        foreach (var c in _caches.Values) c.Clear();
    }
}
