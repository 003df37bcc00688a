using System.Runtime.InteropServices;
using System.Text;
using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist;

/// <summary>
/// Reads groups, datasets and attributes of an HDF5 file through the native HDF5 library.
/// Paths may be given with or without a leading '/', and a trailing '/' is ignored.
/// </summary>
public partial class H5Reader : IDisposable
{
    protected long _fid = -1;
    private bool _disposed;

    public string Filename { get; }
    public bool IsDisposed => _disposed;

    static bool _safetyChecks = true;

    /// <summary>Opens an existing file for reading.</summary>
    public H5Reader(string filename) : this(filename, false) { }

    protected H5Reader(string filename, bool writable)
    {
        H5.EnsureOpen();
        Filename = filename;
        long fapl = H5.H5Pcreate(H5.P_FILE_ACCESS);
        H5.H5Pset_file_locking(fapl, 0, 1);
        H5.H5Pset_fclose_degree(fapl, 3);
        try
        {
            if (writable)
            {
                if (File.Exists(filename)) _fid = H5.H5Fopen(filename, H5.F_ACC_RDWR, fapl);
                else _fid = H5.H5Fcreate(filename, H5.F_ACC_TRUNC, H5.P_DEFAULT, fapl);
            }
            else
            {
                if (!File.Exists(filename)) throw new FileNotFoundException("HDF5 file not found", filename);
                _fid = H5.H5Fopen(filename, H5.F_ACC_RDONLY, fapl);
            }
        }
        finally { H5.H5Pclose(fapl); }
        if (_fid < 0) throw new IOException("Unable to open HDF5 file '" + filename + "'" + (writable ? " for writing." : "."));
    }

    #region Static helpers

    /// <summary>True when the file exists and is an HDF5 file.</summary>
    public static bool IsValid(string filename)
    {
        if (string.IsNullOrEmpty(filename) || !File.Exists(filename)) return false;
        H5.EnsureOpen();
        return H5.H5Fis_hdf5(filename) > 0;
    }

    /// <summary>Turns the logging of failed HDF5 calls on or off.</summary>
    public static void SetLogging(bool enabled) => H5.LogErrors = enabled;

    /// <summary>With safety checks off, reads skip the existence checks that give a clear error for a missing path.</summary>
    public static void SetSafetyChecks(bool enabled) => _safetyChecks = enabled;

    /// <summary>Joins two HDF5 path parts with exactly one '/'.</summary>
    public static string PathCombine(string a, string b)
    {
        if (string.IsNullOrEmpty(a)) return b;
        if (string.IsNullOrEmpty(b)) return a;
        return a.TrimEnd('/') + "/" + b.TrimStart('/');
    }

    /// <summary>
    /// Number of columns in a column chunk of a rows x cols dataset so that one chunk holds about
    /// targetBytes (at least 1, at most cols).
    /// </summary>
    public static int ColumnChunkSize(long rows, long cols, long targetBytes, int bytesPerValue)
    {
        long n = targetBytes / Math.Max(1, rows * bytesPerValue);
        return (int)Math.Max(1, Math.Min(Math.Max(1, cols), n));
    }

    /// <summary>Number of rows in a row chunk of a rows x cols dataset so that one chunk holds about targetBytes.</summary>
    public static int RowChunkSize(long rows, long cols, long targetBytes, int bytesPerValue)
    {
        long n = targetBytes / Math.Max(1, cols * bytesPerValue);
        return (int)Math.Max(1, Math.Min(Math.Max(1, rows), n));
    }

    internal static string Norm(string path)
    {
        if (string.IsNullOrEmpty(path)) return "/";
        path = path.Replace('\\', '/');
        while (path.Contains("//")) path = path.Replace("//", "/");
        if (path.Length > 1) path = path.TrimEnd('/');
        return path.Length == 0 ? "/" : path;
    }

    #endregion

    #region Existence and structure

    protected void CheckOpen()
    {
        if (_disposed) throw new ObjectDisposedException(nameof(H5Reader), Filename);
    }

    /// <summary>True when every link along the path exists (the last one may point nowhere).</summary>
    protected bool LinkExists(string path)
    {
        CheckOpen();
        path = Norm(path);
        if (path == "/") return true;
        var parts = path.Trim('/').Split('/');
        var sb = new StringBuilder(path.StartsWith('/') ? "/" : "");
        for (int i = 0; i < parts.Length; i++)
        {
            if (i > 0) sb.Append('/');
            sb.Append(parts[i]);
            if (H5.H5Lexists(_fid, sb.ToString(), H5.P_DEFAULT) <= 0) return false;
        }
        return true;
    }

    /// <summary>The HDF5 object kind at path (H5I type), or -1 when nothing is there.</summary>
    protected int ObjectType(string path)
    {
        path = Norm(path);
        if (!LinkExists(path)) return -1;
        if (path == "/") return H5.I_GROUP;
        long id = H5.H5Oopen(_fid, path, H5.P_DEFAULT);
        if (id < 0) return -1;
        int t = H5.H5Iget_type(id);
        H5.H5Oclose(id);
        return t;
    }

    public bool ExistsAsDataset(string path) => ObjectType(path) == H5.I_DATASET;
    public bool ExistsAsGroup(string path) => ObjectType(path) == H5.I_GROUP;

    public bool ExistsAsAttribute(string objectName, string attributeName)
    {
        if (ObjectType(objectName) < 0) return false;
        long o = H5.H5Oopen(_fid, Norm(objectName), H5.P_DEFAULT);
        try { return H5.H5Aexists(o, attributeName) > 0; }
        finally { H5.H5Oclose(o); }
    }

    unsafe delegate int LinkIterate(long group, nint name, nint info, nint data);
    unsafe delegate int AttrIterate(long loc, nint name, nint info, nint data);

    /// <summary>Names of the direct children of a group (in name order), with their object kinds.</summary>
    protected unsafe List<(string Name, int Type)> Children(string group)
    {
        CheckOpen();
        var result = new List<(string, int)>();
        group = Norm(group);
        if (ObjectType(group) != H5.I_GROUP) return result;
        long g = H5.H5Gopen2(_fid, group, H5.P_DEFAULT);
        var names = new List<string>();
        LinkIterate cb = (grp, name, info, data) => { names.Add(Marshal.PtrToStringUTF8(name)); return 0; };
        ulong idx = 0;
        H5.H5Literate(g, 0, 0, &idx, Marshal.GetFunctionPointerForDelegate(cb), 0);
        GC.KeepAlive(cb);
        foreach (var n in names)
        {
            long o = H5.H5Oopen(g, n, H5.P_DEFAULT);
            int t = -1;
            if (o >= 0) { t = H5.H5Iget_type(o); H5.H5Oclose(o); }
            result.Add((n, t));
        }
        H5.H5Gclose(g);
        return result;
    }

    /// <summary>Names (not paths) of the groups directly under a group.</summary>
    public List<string> GetGroupNames(string group) => Children(group).Where(c => c.Type == H5.I_GROUP).Select(c => c.Name).ToList();

    /// <summary>Names (not paths) of the datasets directly under a group.</summary>
    public string[] GetDatasetNames(string group) => Children(group).Where(c => c.Type == H5.I_DATASET).Select(c => c.Name).ToArray();

    public int GetDatasetCount(string group) => Children(group).Count(c => c.Type == H5.I_DATASET);

    /// <summary>Absolute paths of the groups directly under a group.</summary>
    public List<string> GetFullyQualifiedGroupNames(string group)
    {
        string g = Norm(group);
        if (!g.StartsWith('/')) g = "/" + g;
        return GetGroupNames(g).Select(c => g == "/" ? "/" + c : g + "/" + c).ToList();
    }

    /// <summary>True when the last link of the path is an external link.</summary>
    public unsafe bool PathIsExternalLink(string path)
    {
        CheckOpen();
        path = Norm(path);
        if (path == "/" || H5.H5Lexists(_fid, path, H5.P_DEFAULT) <= 0) return false;
        byte* info = stackalloc byte[64];
        if (H5.H5Lget_info(_fid, path, info, H5.P_DEFAULT) < 0) return false;
        return *(int*)info == H5.L_TYPE_EXTERNAL;
    }

    /// <summary>Reads the target file and object path of an external link.</summary>
    public unsafe bool TryGetExternalLinkValue(string path, ref string filename, ref string objectPath)
    {
        if (!PathIsExternalLink(path)) return false;
        path = Norm(path);
        byte* info = stackalloc byte[64];
        H5.H5Lget_info(_fid, path, info, H5.P_DEFAULT);
        nuint size = *(nuint*)(info + 24);
        var buf = new byte[(int)size + 1];
        fixed (byte* b = buf)
        {
            if (H5.H5Lget_val(_fid, path, b, size, H5.P_DEFAULT) < 0) return false;
            uint flags; byte* f; byte* o;
            if (H5.H5Lunpack_elink_val(b, size, &flags, &f, &o) < 0) return false;
            filename = Marshal.PtrToStringUTF8((nint)f);
            objectPath = Marshal.PtrToStringUTF8((nint)o);
        }
        return true;
    }

    #endregion

    #region Dataset shape

    protected long OpenDatasetId(string name)
    {
        CheckOpen();
        name = Norm(name);
        if (_safetyChecks && !ExistsAsDataset(name)) throw new ObjectNotFoundException(name);
        long d = H5.H5Dopen2(_fid, name, H5.P_DEFAULT);
        if (d < 0) throw new ObjectNotFoundException(name);
        return d;
    }

    internal static ulong[] SpaceDims(long space)
    {
        int n = H5.H5Sget_simple_extent_ndims(space);
        var dims = new ulong[Math.Max(0, n)];
        if (n > 0) H5.H5Sget_simple_extent_dims(space, dims, null);
        return dims;
    }

    internal static ulong[] DatasetDims(long dset)
    {
        long s = H5.H5Dget_space(dset);
        try { return SpaceDims(s); } finally { H5.H5Sclose(s); }
    }

    public long[] GetDatasetDimensions(string name)
    {
        long d = OpenDatasetId(name);
        try { return DatasetDims(d).Select(v => (long)v).ToArray(); } finally { H5.H5Dclose(d); }
    }

    public long[] GetDatasetDimensions(H5DatasetID dset)
    {
        CheckOpen();
        return DatasetDims(dset.ID).Select(v => (long)v).ToArray();
    }

    public int GetDatasetNDims(string name) => GetDatasetDimensions(name).Length;

    /// <summary>The chunk dimensions of a chunked dataset, or null for other layouts.</summary>
    public long[] GetChunkSize(string name)
    {
        long d = OpenDatasetId(name);
        try { return ChunkDims(d)?.Select(v => (long)v).ToArray(); } finally { H5.H5Dclose(d); }
    }

    internal static ulong[] ChunkDims(long dset)
    {
        long p = H5.H5Dget_create_plist(dset);
        try
        {
            if (H5.H5Pget_layout(p) != H5.D_CHUNKED) return null;
            var dims = new ulong[32];
            int n = H5.H5Pget_chunk(p, 32, dims);
            return n <= 0 ? null : dims.Take(n).ToArray();
        }
        finally { H5.H5Pclose(p); }
    }

    /// <summary>Dimensions and chunk dimensions of a dataset (chunk dimensions equal the dimensions when it is not chunked).</summary>
    public Caching.DatasetParameters GetDatasetParameters(string name)
    {
        long d = OpenDatasetId(name);
        try
        {
            var dims = DatasetDims(d).Select(v => (long)v).ToArray();
            var chunk = ChunkDims(d)?.Select(v => (long)v).ToArray() ?? dims;
            return new Caching.DatasetParameters { Name = name, Dimensions = dims, ChunkDimensions = chunk };
        }
        finally { H5.H5Dclose(d); }
    }

    /// <summary>
    /// The .NET element type of a dataset: a numeric type, string, or CompoundFieldDefinition for a compound dataset.
    /// </summary>
    public Type GetDatasetType(string name)
    {
        long d = OpenDatasetId(name);
        long t = H5.H5Dget_type(d);
        try { return H5Types.ToClr(t); }
        finally { H5.H5Tclose(t); H5.H5Dclose(d); }
    }

    /// <summary>Opens a dataset and keeps it open until the returned identifier is disposed.</summary>
    public H5DatasetID OpenDataset(string name) => new H5DatasetID(OpenDatasetId(name), Norm(name));

    /// <summary>Opens a dataset with a chunk cache of the given size in bytes (0 keeps the library default).</summary>
    public H5DatasetID OpenDataset(string name, long chunkCacheBytes)
    {
        if (chunkCacheBytes <= 0) return OpenDataset(name);
        CheckOpen();
        long dapl = H5.H5Pcreate(H5.P_DATASET_ACCESS);
        H5.H5Pset_chunk_cache(dapl, 12421, (nuint)chunkCacheBytes, 0.75);
        long d = H5.H5Dopen2(_fid, Norm(name), dapl);
        H5.H5Pclose(dapl);
        if (d < 0) throw new ObjectNotFoundException(name);
        return new H5DatasetID(d, Norm(name));
    }

    #endregion

    ~H5Reader()
    {
        if (_fid >= 0) H5.H5Fclose(_fid);
    }

    public void Dispose()
    {
        if (_disposed) return;
        if (_fid >= 0) H5.H5Fclose(_fid);
        _fid = -1;
        _disposed = true;
        GC.SuppressFinalize(this);
    }
}
