/*
 * Binds the native HDF5 C library. A module initializer installs a resolver that maps the names
 * "hdf5" and "hdf5_hl" to the first file that loads from a per-platform list, and caches the
 * handle. EnsureOpen must run before any call that uses the predefined type or property-class ids,
 * because those fields stay zero until it reads them from the library's exported globals after
 * H5open. The declared calls report failure through negative results, and Check turns those into
 * logged exceptions through Fail. Filters, CreateBoolType and Close are small helpers built on
 * these calls.
 */
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace H5Assist.Native;

/// <summary>
/// The calls into the native HDF5 C library (1.10 API, 64-bit identifiers) that H5Reader and H5Writer use.
/// The library names "hdf5" and "hdf5_hl" are resolved to the system's serial HDF5 build.
/// </summary>
internal static unsafe class H5
{
    /// <summary>
    /// Every DllImport here names this library, and the resolver decides which file backs it, so a
    /// new name must also be handled in Resolve and Load.
    /// </summary>
    const string Lib = "hdf5";

    #region Library loading

    /// <summary>
    /// Runs when the module loads, before any P/Invoke in the assembly binds. SetDllImportResolver
    /// throws InvalidOperationException when the assembly already has a resolver; that case is
    /// swallowed and the existing resolver stays.
    /// </summary>
    [ModuleInitializer]
    internal static void RegisterResolver()
    {
        try { NativeLibrary.SetDllImportResolver(typeof(H5).Assembly, Resolve); }
        catch (InvalidOperationException) { }
    }

    /// <summary>
    /// Handles per library name, guarded by locking on the dictionary itself. A failed load is
    /// cached as 0 too, so it is not retried, and returning 0 leaves the runtime's default probing
    /// in charge.
    /// </summary>
    static readonly Dictionary<string, nint> _loaded = new();

    static nint Resolve(string name, Assembly assembly, DllImportSearchPath? path)
    {
        // Any other name gets 0, so the runtime resolves it the normal way.
        if (name != "hdf5" && name != "hdf5_hl") return 0;
        lock (_loaded)
        {
            if (_loaded.TryGetValue(name, out var h)) return h;
            h = Load(name);
            _loaded[name] = h;
            return h;
        }
    }

    /// <summary>
    /// Returns the handle of the first candidate NativeLibrary.TryLoad accepts, or 0 when none
    /// loads. Windows tries only name.dll; other systems try multiarch paths first, then bare names
    /// found on the loader path.
    /// </summary>
    static nint Load(string name)
    {
        var candidates = new List<string>();
        if (OperatingSystem.IsWindows()) candidates.Add(name + ".dll");
        else
        {
            // Any architecture not listed here, x64 included, uses the x86_64-linux-gnu directory.
            // On macOS these paths are still tried before the .dylib name.
            string arch = RuntimeInformation.ProcessArchitecture switch
            {
                Architecture.Arm64 => "aarch64-linux-gnu",
                Architecture.X86 => "i386-linux-gnu",
                Architecture.Arm => "arm-linux-gnueabihf",
                _ => "x86_64-linux-gnu"
            };
            string serial = name == "hdf5" ? "libhdf5_serial" : "libhdf5_serial_hl";
            // Example for "hdf5_hl" on x64: /usr/lib/x86_64-linux-gnu/hdf5/serial/libhdf5_hl.so,
            // then /usr/lib/x86_64-linux-gnu/libhdf5_serial_hl.so, then libhdf5_serial_hl.so, a
            // versioned name and libhdf5_hl.so.
            candidates.Add($"/usr/lib/{arch}/hdf5/serial/lib{name}.so");
            candidates.Add($"/usr/lib/{arch}/{serial}.so");
            candidates.Add($"{serial}.so");
            candidates.Add(name == "hdf5" ? "libhdf5_serial.so.103" : "libhdf5_serial_hl.so.100");
            candidates.Add($"lib{name}.so");
            if (OperatingSystem.IsMacOS()) candidates.Add($"lib{name}.dylib");
        }
        foreach (var c in candidates)
            if (NativeLibrary.TryLoad(c, out var h)) return h;
        return 0;
    }

    static readonly object _initLock = new();
    static bool _initialized;

    /// <summary>Opens the library once, silences its error stack printing and reads the predefined type ids.</summary>
    internal static void EnsureOpen()
    {
        // The flag is tested before and after taking the lock, so later callers skip the lock and
        // initialization happens once.
        if (_initialized) return;
        lock (_initLock)
        {
            if (_initialized) return;
            // H5open must come before reading the globals below, because the library sets those
            // identifier variables while it initializes.
            H5open();
            // A default stack (0) with a null function turns off automatic error printing.
            // Failures then show only as negative return values.
            H5Eset_auto2(0, 0, 0);
            var lib = Resolve(Lib, typeof(H5).Assembly, null);
            // Each exported symbol is a global variable holding a 64-bit identifier. GetExport
            // gives its address, and ReadInt64 reads the id stored there.
            long G(string sym) => Marshal.ReadInt64(NativeLibrary.GetExport(lib, sym));
            T_NATIVE_SCHAR = G("H5T_NATIVE_SCHAR_g");
            T_NATIVE_UCHAR = G("H5T_NATIVE_UCHAR_g");
            T_NATIVE_SHORT = G("H5T_NATIVE_SHORT_g");
            T_NATIVE_USHORT = G("H5T_NATIVE_USHORT_g");
            T_NATIVE_INT = G("H5T_NATIVE_INT_g");
            T_NATIVE_UINT = G("H5T_NATIVE_UINT_g");
            T_NATIVE_LLONG = G("H5T_NATIVE_LLONG_g");
            T_NATIVE_ULLONG = G("H5T_NATIVE_ULLONG_g");
            T_NATIVE_FLOAT = G("H5T_NATIVE_FLOAT_g");
            T_NATIVE_DOUBLE = G("H5T_NATIVE_DOUBLE_g");
            T_C_S1 = G("H5T_C_S1_g");
            P_DATASET_CREATE = G("H5P_CLS_DATASET_CREATE_ID_g");
            P_DATASET_ACCESS = G("H5P_CLS_DATASET_ACCESS_ID_g");
            P_LINK_CREATE = G("H5P_CLS_LINK_CREATE_ID_g");
            P_FILE_ACCESS = G("H5P_CLS_FILE_ACCESS_ID_g");
            // Set only after every id was read, so an exception partway through leaves it false
            // and the next call repeats the whole sequence.
            _initialized = true;
        }
    }

    /// <summary>
    /// These stay 0 until EnsureOpen runs, so any call that passes one must come after it.
    /// </summary>
    internal static long T_NATIVE_SCHAR, T_NATIVE_UCHAR, T_NATIVE_SHORT, T_NATIVE_USHORT, T_NATIVE_INT, T_NATIVE_UINT,
        T_NATIVE_LLONG, T_NATIVE_ULLONG, T_NATIVE_FLOAT, T_NATIVE_DOUBLE, T_C_S1;
    internal static long P_DATASET_CREATE, P_DATASET_ACCESS, P_LINK_CREATE, P_FILE_ACCESS;

    #endregion

    #region Constants

    /// <summary>
    /// These mirror values from the HDF5 C headers and must match the loaded library; 0 is the
    /// H5P_DEFAULT and H5S_ALL default.
    /// </summary>
    internal const long P_DEFAULT = 0, S_ALL = 0;
    internal const uint F_ACC_RDONLY = 0, F_ACC_RDWR = 1, F_ACC_TRUNC = 2;
    internal const ulong S_UNLIMITED = ulong.MaxValue;
    internal static readonly nuint T_VARIABLE = nuint.MaxValue;
    /// <summary>
    /// Kinds returned by H5Iget_type. H5Reader.ObjectType compares its result with I_GROUP and
    /// I_DATASET.
    /// </summary>
    internal const int I_FILE = 1, I_GROUP = 2, I_DATASET = 5;
    internal const int T_INTEGER = 0, T_FLOAT = 1, T_STRING = 3, T_BITFIELD = 4, T_OPAQUE = 5, T_COMPOUND = 6, T_ENUM = 8, T_VLEN = 9, T_ARRAY = 10;
    internal const int T_SGN_NONE = 0;
    internal const int T_STR_NULLTERM = 0, T_STR_NULLPAD = 1;
    internal const int S_SCALAR = 0, S_SIMPLE = 1, S_NULL = 2;
    internal const int D_CHUNKED = 2;
    /// <summary>
    /// L_TYPE_EXTERNAL is compared with the link-type int that H5Lget_info writes at the start of
    /// its info buffer.
    /// </summary>
    internal const int L_TYPE_HARD = 0, L_TYPE_SOFT = 1, L_TYPE_EXTERNAL = 64;

    #endregion

    #region General, files, errors

    /// <summary>
    /// Calls returning int report failure as a negative status, and calls returning long as a
    /// negative identifier. None of them throws, so callers test results or use Check.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5open();
    [DllImport(Lib)] internal static extern int H5Eset_auto2(long estack, nint func, nint data);
    [DllImport(Lib)] internal static extern int H5free_memory(nint buf);
    [DllImport(Lib)] internal static extern int H5Iget_type(long id);
    /// <summary>
    /// Positive means an HDF5 file, 0 another file and negative an error, which is why IsValid
    /// tests for &gt; 0.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Fis_hdf5(string name);
    [DllImport(Lib)] internal static extern long H5Fcreate(string name, uint flags, long fcpl, long fapl);
    [DllImport(Lib)] internal static extern long H5Fopen(string name, uint flags, long fapl);
    [DllImport(Lib)] internal static extern int H5Fclose(long id);
    [DllImport(Lib)] internal static extern int H5Fflush(long id, int scope);
    [DllImport(Lib)] internal static extern int H5Pset_file_locking(long fapl, byte useLocking, byte ignoreWhenDisabled);
    [DllImport(Lib)] internal static extern int H5Pset_fclose_degree(long fapl, int degree);

    #endregion

    #region Groups, links, objects

    [DllImport(Lib)] internal static extern long H5Gcreate2(long loc, string name, long lcpl, long gcpl, long gapl);
    [DllImport(Lib)] internal static extern long H5Gopen2(long loc, string name, long gapl);
    [DllImport(Lib)] internal static extern int H5Gclose(long id);
    [DllImport(Lib)] internal static extern int H5Lexists(long loc, string name, long lapl);
    [DllImport(Lib)] internal static extern int H5Ldelete(long loc, string name, long lapl);
    [DllImport(Lib)] internal static extern int H5Lmove(long src, string srcName, long dst, string dstName, long lcpl, long lapl);
    /// <summary>
    /// Writes an H5L_info_t struct into the raw buffer, so the caller must supply at least its
    /// size. H5Reader reads the link type at offset 0 and the value size at offset 24.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Lget_info(long loc, string name, byte* info, long lapl);
    [DllImport(Lib)] internal static extern int H5Lget_val(long loc, string name, byte* buf, nuint size, long lapl);
    /// <summary>
    /// The returned file and path pointers point into buf, so buf must stay pinned and unchanged
    /// until both strings are copied, as inside TryGetExternalLinkValue's fixed block.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Lunpack_elink_val(byte* buf, nuint size, uint* flags, byte** file, byte** path);
    [DllImport(Lib)] internal static extern int H5Lcreate_soft(string target, long loc, string name, long lcpl, long lapl);
    [DllImport(Lib)] internal static extern int H5Lcreate_external(string file, string objName, long loc, string name, long lcpl, long lapl);
    /// <summary>
    /// op is a native callback pointer, and its delegate must stay reachable until the call
    /// returns, hence GC.KeepAlive in Children. Index type 0 with order 0 walks links by name,
    /// increasing.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Literate(long grp, int idxType, int order, ulong* idx, nint op, nint data);
    [DllImport(Lib)] internal static extern long H5Oopen(long loc, string name, long lapl);
    [DllImport(Lib)] internal static extern int H5Oclose(long id);
    [DllImport(Lib)] internal static extern int H5Ocopy(long src, string srcName, long dst, string dstName, long ocpypl, long lcpl);
    [DllImport(Lib)] internal static extern int H5Pset_create_intermediate_group(long lcpl, uint flag);

    #endregion

    #region Datasets, dataspaces, properties

    [DllImport(Lib)] internal static extern long H5Dcreate2(long loc, string name, long type, long space, long lcpl, long dcpl, long dapl);
    [DllImport(Lib)] internal static extern long H5Dopen2(long loc, string name, long dapl);
    [DllImport(Lib)] internal static extern int H5Dclose(long id);
    [DllImport(Lib)] internal static extern long H5Dget_space(long id);
    [DllImport(Lib)] internal static extern long H5Dget_type(long id);
    [DllImport(Lib)] internal static extern long H5Dget_create_plist(long id);
    /// <summary>
    /// buf must hold the selected elements in memType's layout. With S_ALL for both spaces, that is
    /// the whole dataset.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Dread(long dset, long memType, long memSpace, long fileSpace, long xfer, void* buf);
    [DllImport(Lib)] internal static extern int H5Dwrite(long dset, long memType, long memSpace, long fileSpace, long xfer, void* buf);
    [DllImport(Lib)] internal static extern int H5Dset_extent(long dset, ulong[] size);
    /// <summary>
    /// Frees the memory the library allocated for variable-length elements read into buf, using the
    /// same type and space as that read.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Dvlen_reclaim(long type, long space, long xfer, void* buf);
    [DllImport(Lib)] internal static extern int H5Dwrite_chunk(long dset, long dxpl, uint filters, ulong[] offset, nuint size, void* buf);

    [DllImport(Lib)] internal static extern long H5Screate(int type);
    /// <summary>
    /// A null maxdims sets the maximum to dims, so that space cannot grow.
    /// </summary>
    [DllImport(Lib)] internal static extern long H5Screate_simple(int rank, ulong[] dims, ulong[] maxdims);
    [DllImport(Lib)] internal static extern int H5Sclose(long id);
    [DllImport(Lib)] internal static extern int H5Sget_simple_extent_ndims(long id);
    [DllImport(Lib)] internal static extern int H5Sget_simple_extent_dims(long id, ulong[] dims, ulong[] maxdims);
    [DllImport(Lib)] internal static extern int H5Sget_simple_extent_type(long id);
    [DllImport(Lib)] internal static extern long H5Sget_simple_extent_npoints(long id);
    [DllImport(Lib)] internal static extern int H5Sselect_hyperslab(long space, int op, ulong[] start, ulong[] stride, ulong[] count, ulong[] block);

    [DllImport(Lib)] internal static extern long H5Pcreate(long cls);
    [DllImport(Lib)] internal static extern int H5Pclose(long id);
    [DllImport(Lib)] internal static extern int H5Pset_chunk(long plist, int ndims, ulong[] dims);
    /// <summary>
    /// Returns the chunk rank and fills at most maxNdims entries. ChunkDims passes 32, the HDF5
    /// maximum rank.
    /// </summary>
    [DllImport(Lib)] internal static extern int H5Pget_chunk(long plist, int maxNdims, ulong[] dims);
    [DllImport(Lib)] internal static extern int H5Pget_layout(long plist);
    [DllImport(Lib)] internal static extern int H5Pset_deflate(long plist, uint level);
    [DllImport(Lib)] internal static extern int H5Pset_fill_value(long plist, long type, void* value);
    [DllImport(Lib)] internal static extern int H5Pget_nfilters(long plist);
    [DllImport(Lib)] internal static extern int H5Pget_filter2(long plist, uint idx, uint* flags, nuint* cdNelmts, uint* cdValues, nuint nameLen, byte* name, uint* config);
    [DllImport(Lib)] internal static extern int H5Pset_chunk_cache(long dapl, nuint slots, nuint bytes, double w0);

    #endregion

    #region Types

    [DllImport(Lib)] internal static extern long H5Tcopy(long type);
    [DllImport(Lib)] internal static extern long H5Tcreate(int cls, nuint size);
    [DllImport(Lib)] internal static extern int H5Tclose(long type);
    [DllImport(Lib)] internal static extern int H5Tget_class(long type);
    [DllImport(Lib)] internal static extern nuint H5Tget_size(long type);
    [DllImport(Lib)] internal static extern int H5Tset_size(long type, nuint size);
    [DllImport(Lib)] internal static extern int H5Tget_sign(long type);
    [DllImport(Lib)] internal static extern int H5Tset_strpad(long type, int pad);
    [DllImport(Lib)] internal static extern int H5Tis_variable_str(long type);
    [DllImport(Lib)] internal static extern long H5Tget_super(long type);
    [DllImport(Lib)] internal static extern int H5Tinsert(long type, string name, nuint offset, long member);
    [DllImport(Lib)] internal static extern int H5Tget_nmembers(long type);
    /// <summary>
    /// The name is allocated by the library and must be released with H5free_memory after it is
    /// copied, as FromType does.
    /// </summary>
    [DllImport(Lib)] internal static extern nint H5Tget_member_name(long type, uint idx);
    [DllImport(Lib)] internal static extern nuint H5Tget_member_offset(long type, uint idx);
    [DllImport(Lib)] internal static extern long H5Tget_member_type(long type, uint idx);
    [DllImport(Lib)] internal static extern long H5Tenum_create(long baseType);
    [DllImport(Lib)] internal static extern int H5Tenum_insert(long type, string name, void* value);
    [DllImport(Lib)] internal static extern int H5Tget_array_ndims(long type);
    [DllImport(Lib)] internal static extern int H5Tget_array_dims2(long type, ulong[] dims);

    #endregion

    #region Attributes

    [DllImport(Lib)] internal static extern long H5Acreate2(long loc, string name, long type, long space, long acpl, long aapl);
    [DllImport(Lib)] internal static extern long H5Aopen(long obj, string name, long aapl);
    [DllImport(Lib)] internal static extern int H5Aexists(long obj, string name);
    [DllImport(Lib)] internal static extern int H5Aclose(long id);
    [DllImport(Lib)] internal static extern int H5Adelete(long obj, string name);
    [DllImport(Lib)] internal static extern long H5Aget_space(long id);
    [DllImport(Lib)] internal static extern long H5Aget_type(long id);
    [DllImport(Lib)] internal static extern int H5Aread(long id, long memType, void* buf);
    [DllImport(Lib)] internal static extern int H5Awrite(long id, long memType, void* buf);
    [DllImport(Lib)] internal static extern int H5Aiterate2(long loc, int idxType, int order, ulong* idx, nint op, nint data);

    #endregion

    #region Helpers

    /// <summary>The filter ids of a dataset creation property list, in pipeline order.</summary>
    internal static int[] Filters(long dcpl)
    {
        // A negative count (failure) yields an empty array.
        int n = H5Pget_nfilters(dcpl);
        var ids = new int[Math.Max(0, n)];
        for (uint i = 0; i < ids.Length; i++)
        {
            // nelmts is reset to 8 on each pass because the call treats it as cd's capacity and
            // writes back the real count. cd, name and config are scratch; only the returned id is
            // kept.
            uint flags, config; nuint nelmts = 8; uint* cd = stackalloc uint[8]; byte* name = stackalloc byte[64];
            // A failed query stores its negative result as the id.
            ids[i] = H5Pget_filter2(dcpl, i, &flags, &nelmts, cd, 64, name, &config);
        }
        return ids;
    }

    /// <summary>
    /// The deflate filter id, to compare with entries from Filters.
    /// </summary>
    internal const int Z_FILTER_DEFLATE = 1;

    /// <summary>The boolean type of compound fields: an 8-bit enum FALSE = 0, TRUE = 1 (the caller closes it).</summary>
    internal static long CreateBoolType()
    {
        // The base is native signed char, so each member value is a one-byte sbyte.
        // CompoundTypeDefinition stores a bool field as that single byte, 0 or 1.
        long t = H5Tenum_create(T_NATIVE_SCHAR);
        sbyte f = 0, tr = 1;
        H5Tenum_insert(t, "FALSE", &f);
        H5Tenum_insert(t, "TRUE", &tr);
        return t;
    }

    static readonly Microsoft.Extensions.Logging.ILogger _logger = Utility.Logging.LogHelper.GetLogger("H5Assist");

    /// <summary>Whether failed HDF5 calls are written to the log (besides the exception they raise).</summary>
    internal static bool LogErrors = true;

    /// <summary>
    /// Returns the exception rather than throwing it, so callers write throw Fail(...). The message
    /// names only the operation, since error-stack printing is off.
    /// </summary>
    static Exception Fail(string what)
    {
        if (LogErrors) Microsoft.Extensions.Logging.LoggerExtensions.LogError(_logger, "HDF5 call failed: {Operation}", what);
        return new Exception("HDF5 error: " + what);
    }

    /// <summary>
    /// An int status binds to this overload. A long identifier binds to the next one, which returns
    /// it so the check can wrap a call inline, e.g. long t = Check(H5Tcreate(...), ...).
    /// </summary>
    internal static void Check(int status, string what)
    {
        if (status < 0) throw Fail(what);
    }

    internal static long Check(long id, string what)
    {
        if (id < 0) throw Fail(what);
        return id;
    }

    /// <summary>Releases any HDF5 identifier by its kind.</summary>
    internal static void Close(long id)
    {
        // 0 is the P_DEFAULT and S_ALL placeholder, and negatives are failed ids, so neither is
        // closed.
        if (id <= 0) return;
        // Each kind code is sent to its matching close function; an id of any other kind is left
        // open.
        switch (H5Iget_type(id))
        {
            case 1: H5Fclose(id); break;
            case 2: H5Gclose(id); break;
            case 3: H5Tclose(id); break;
            case 4: H5Sclose(id); break;
            case 5: H5Dclose(id); break;
            case 6: H5Aclose(id); break;
            case 10: H5Pclose(id); break;
        }
    }

    #endregion
}
