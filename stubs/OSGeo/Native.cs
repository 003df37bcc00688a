// Stand-in for the managed GDAL bindings: the DllImport declarations of libgdal's C API that the
// OSGeo.GDAL/OGR/OSR classes of this folder hand on to, the resolver that finds the native
// library (libgdal.so.32 on Debian), and the error and string-list helpers they share.
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace OSGeo;

internal static class Native
{
    /// <summary>
    /// Each declaration binds straight to libgdal's C API under this one library name, unlike the
    /// public GDAL C# bindings, whose OSGeo classes call through their own SWIG wrapper libraries
    /// (gdal_wrap, ogr_wrap, osr_wrap); the resolver below maps the name to a real file.
    /// </summary>
    const string Lib = "gdal";

    /// <summary>
    /// A [ModuleInitializer] method is run by the runtime once, when the assembly's module is first
    /// used, so the resolver is registered before any DllImport here is first bound;
    /// SetDllImportResolver throws if the assembly already has a resolver.
    /// </summary>
    [ModuleInitializer]
    internal static void RegisterResolver()
    {
        NativeLibrary.SetDllImportResolver(typeof(Native).Assembly, Resolve);
    }

    static IntPtr Resolve(string name, Assembly assembly, DllImportSearchPath? path)
    {
        // For any other library name, IntPtr.Zero hands the lookup back to the runtime's default
        // probing.
        if (name != Lib) return IntPtr.Zero;
        // The candidates are tried in order, so on Debian the versioned libgdal.so.32 is taken
        // first, a system with only the unversioned link gets libgdal.so, and macOS gets
        // libgdal.dylib.
        foreach (var candidate in new[] { "libgdal.so.32", "libgdal.so", "gdal", "libgdal.dylib" })
        {
            if (NativeLibrary.TryLoad(candidate, assembly, path, out var handle)) return handle;
        }
        // If no candidate loads, the default probing for "gdal" runs, and the first GDAL call then
        // fails with a DllNotFoundException if that finds nothing either.
        return IntPtr.Zero;
    }

    // ---- errors (CPLErr: CE_Failure = 3, CE_Fatal = 4) ----
    internal static bool UseExceptions;

    [DllImport(Lib)] internal static extern IntPtr CPLGetLastErrorMsg();
    [DllImport(Lib)] internal static extern int CPLGetLastErrorType();
    [DllImport(Lib)] internal static extern void CPLErrorReset();

    internal static string LastError() => Str(CPLGetLastErrorMsg());

    /// <summary>Throws GDAL's last error for a failed CPLErr when exceptions are on; else returns it.</summary>
    internal static int CheckErr(int cplErr)
    {
        if (cplErr >= 3 && UseExceptions) throw new ApplicationException(LastError());
        return cplErr;
    }

    /// <summary>Throws GDAL's last error for a failed OGRErr when exceptions are on; else returns it.</summary>
    internal static int CheckOgrErr(int ogrErr)
    {
        if (ogrErr != 0 && UseExceptions)
        {
            var msg = LastError();
            throw new ApplicationException(string.IsNullOrEmpty(msg) ? "OGR Error: " + ogrErr : msg);
        }
        return ogrErr;
    }

    /// <summary>Throws for a null handle when exceptions are on.</summary>
    internal static IntPtr CheckHandle(IntPtr h)
    {
        if (h == IntPtr.Zero && UseExceptions) throw new ApplicationException(LastError());
        return h;
    }

    // ---- strings ----
    internal static string Str(IntPtr p) => p == IntPtr.Zero ? null : Marshal.PtrToStringUTF8(p);

    /// <summary>Reads and frees a string that GDAL allocated.</summary>
    internal static string TakeStr(IntPtr p)
    {
        var s = Str(p);
        if (p != IntPtr.Zero) VSIFree(p);
        return s;
    }

    /// <summary>Reads a NULL-terminated char** list.</summary>
    internal static string[] StrList(IntPtr list)
    {
        var items = new List<string>();
        if (list == IntPtr.Zero) return items.ToArray();
        for (int i = 0; ; i++)
        {
            var p = Marshal.ReadIntPtr(list, i * IntPtr.Size);
            if (p == IntPtr.Zero) break;
            items.Add(Str(p));
        }
        return items.ToArray();
    }

    [DllImport(Lib)] internal static extern void VSIFree(IntPtr p);
    [DllImport(Lib)] internal static extern IntPtr VSIMalloc(UIntPtr size);
    [DllImport(Lib)] internal static extern IntPtr CPLStrdup(string s);
    [DllImport(Lib)] internal static extern void CSLDestroy(IntPtr list);
    [DllImport(Lib)] internal static extern IntPtr CSLAddString(IntPtr list, string s);

    /// <summary>A NULL-terminated char** built by GDAL from managed strings; freed on dispose.</summary>
    internal sealed class Csl : IDisposable
    {
        public IntPtr Ptr;
        public Csl(IEnumerable<string> items)
        {
            if (items == null) return;
            foreach (var s in items) Ptr = CSLAddString(Ptr, s);
        }
        public void Dispose()
        {
            if (Ptr != IntPtr.Zero) CSLDestroy(Ptr);
            Ptr = IntPtr.Zero;
        }
    }

    // ---- configuration, drivers ----
    [DllImport(Lib)] internal static extern void GDALAllRegister();
    [DllImport(Lib)] internal static extern void OGRRegisterAll();
    [DllImport(Lib)] internal static extern void GDALDestroyDriverManager();
    [DllImport(Lib)] internal static extern void GDALSetCacheMax64(long bytes);
    [DllImport(Lib)] internal static extern void CPLSetConfigOption(string key, string value);
    [DllImport(Lib)] internal static extern int GDALGetDriverCount();
    [DllImport(Lib)] internal static extern IntPtr GDALGetDriver(int i);
    [DllImport(Lib)] internal static extern IntPtr GDALGetDriverByName(string name);
    [DllImport(Lib)] internal static extern IntPtr GDALGetDriverShortName(IntPtr drv);
    [DllImport(Lib)] internal static extern IntPtr GDALGetDriverLongName(IntPtr drv);
    [DllImport(Lib)] internal static extern IntPtr GDALCreate(IntPtr drv, string name, int x, int y, int bands, int type, IntPtr options);

    // ---- datasets ----
    [DllImport(Lib)] internal static extern IntPtr GDALOpen(string name, int access);
    [DllImport(Lib)] internal static extern IntPtr GDALOpenShared(string name, int access);
    [DllImport(Lib)] internal static extern IntPtr GDALOpenEx(string name, uint flags, IntPtr drivers, IntPtr options, IntPtr siblings);
    [DllImport(Lib)] internal static extern int GDALClose(IntPtr ds);
    [DllImport(Lib)] internal static extern IntPtr GDALGetDatasetDriver(IntPtr ds);
    [DllImport(Lib)] internal static extern int GDALGetRasterXSize(IntPtr ds);
    [DllImport(Lib)] internal static extern int GDALGetRasterYSize(IntPtr ds);
    [DllImport(Lib)] internal static extern int GDALGetRasterCount(IntPtr ds);
    [DllImport(Lib)] internal static extern IntPtr GDALGetRasterBand(IntPtr ds, int band);
    [DllImport(Lib)] internal static extern int GDALGetGeoTransform(IntPtr ds, [Out] double[] gt);
    [DllImport(Lib)] internal static extern int GDALSetGeoTransform(IntPtr ds, double[] gt);
    [DllImport(Lib)] internal static extern IntPtr GDALGetProjectionRef(IntPtr ds);
    [DllImport(Lib)] internal static extern int GDALSetProjection(IntPtr ds, string wkt);
    [DllImport(Lib)] internal static extern IntPtr GDALGetFileList(IntPtr ds);
    [DllImport(Lib)] internal static extern IntPtr GDALGetMetadata(IntPtr obj, string domain);
    [DllImport(Lib)] internal static extern IntPtr GDALGetMetadataItem(IntPtr obj, string name, string domain);
    [DllImport(Lib)] internal static extern int GDALSetMetadataItem(IntPtr obj, string name, string value, string domain);
    [DllImport(Lib)] internal static extern IntPtr GDALAutoCreateWarpedVRT(IntPtr src, string srcWkt, string dstWkt, int resample, double maxError, IntPtr warpOptions);
    [DllImport(Lib)] internal static extern IntPtr GDALInfoOptionsNew(IntPtr argv, IntPtr forBinary);
    [DllImport(Lib)] internal static extern void GDALInfoOptionsFree(IntPtr options);
    [DllImport(Lib)] internal static extern IntPtr GDALInfo(IntPtr ds, IntPtr options);

    // ---- bands ----
    [DllImport(Lib)] internal static extern int GDALGetRasterBandXSize(IntPtr band);
    [DllImport(Lib)] internal static extern int GDALGetRasterBandYSize(IntPtr band);
    [DllImport(Lib)] internal static extern int GDALGetRasterDataType(IntPtr band);
    [DllImport(Lib)] internal static extern void GDALGetBlockSize(IntPtr band, out int x, out int y);
    [DllImport(Lib)] internal static extern double GDALGetRasterNoDataValue(IntPtr band, out int hasNoData);
    [DllImport(Lib)] internal static extern IntPtr GDALGetRasterUnitType(IntPtr band);
    [DllImport(Lib)] internal static extern IntPtr GDALGetRasterColorTable(IntPtr band);
    [DllImport(Lib)] internal static extern int GDALGetColorEntryCount(IntPtr table);
    [DllImport(Lib)] internal static extern IntPtr GDALGetColorEntry(IntPtr table, int i);
    [DllImport(Lib)] internal static extern int GDALGetRasterStatistics(IntPtr band, int approxOk, int force, out double min, out double max, out double mean, out double stddev);
    [DllImport(Lib)] internal static extern int GDALSetRasterStatistics(IntPtr band, double min, double max, double mean, double stddev);
    [DllImport(Lib)] internal static extern int GDALGetRasterHistogramEx(IntPtr band, double min, double max, int buckets, [Out] ulong[] histogram, int includeOutOfRange, int approxOk, OSGeo.GDAL.Gdal.GDALProgressFuncDelegate progress, IntPtr progressData);
    [DllImport(Lib)] internal static extern int GDALGetDefaultHistogramEx(IntPtr band, out double min, out double max, out int buckets, out IntPtr histogram, int force, OSGeo.GDAL.Gdal.GDALProgressFuncDelegate progress, IntPtr progressData);
    [DllImport(Lib)] internal static extern int GDALSetDefaultHistogramEx(IntPtr band, double min, double max, int buckets, ulong[] histogram);
    [DllImport(Lib)] internal static extern int GDALRasterIO(IntPtr band, int rw, int xOff, int yOff, int xSize, int ySize, IntPtr buffer, int bufXSize, int bufYSize, int bufType, int pixelSpace, int lineSpace);

    // ---- virtual files ----
    [DllImport(Lib)] internal static extern IntPtr VSIFOpenEx2L(string name, string access, int setError, IntPtr options);
    [DllImport(Lib)] internal static extern UIntPtr VSIFWriteL(IntPtr buffer, UIntPtr size, UIntPtr count, IntPtr fp);
    [DllImport(Lib)] internal static extern int VSIFCloseL(IntPtr fp);
    [DllImport(Lib)] internal static extern int VSIUnlink(string name);

    // ---- OGR: data sources and layers (GDALDatasetH) ----
    [DllImport(Lib)] internal static extern int GDALDatasetGetLayerCount(IntPtr ds);
    [DllImport(Lib)] internal static extern IntPtr GDALDatasetGetLayer(IntPtr ds, int i);
    [DllImport(Lib)] internal static extern IntPtr GDALDatasetGetLayerByName(IntPtr ds, string name);
    [DllImport(Lib)] internal static extern IntPtr GDALDatasetExecuteSQL(IntPtr ds, string sql, IntPtr filter, string dialect);
    [DllImport(Lib)] internal static extern void GDALDatasetReleaseResultSet(IntPtr ds, IntPtr layer);
    [DllImport(Lib)] internal static extern IntPtr GDALDatasetCreateLayer(IntPtr ds, string name, IntPtr srs, uint type, IntPtr options);
    [DllImport(Lib)] internal static extern IntPtr OGR_L_GetName(IntPtr layer);
    [DllImport(Lib)] internal static extern long OGR_L_GetFeatureCount(IntPtr layer, int force);
    [DllImport(Lib)] internal static extern IntPtr OGR_L_GetGeometryColumn(IntPtr layer);
    [DllImport(Lib)] internal static extern IntPtr OGR_L_GetLayerDefn(IntPtr layer);
    [DllImport(Lib)] internal static extern IntPtr OGR_L_GetNextFeature(IntPtr layer);
    [DllImport(Lib)] internal static extern IntPtr OGR_L_GetSpatialRef(IntPtr layer);
    [DllImport(Lib)] internal static extern void OGR_L_ResetReading(IntPtr layer);
    [DllImport(Lib)] internal static extern void OGR_L_SetSpatialFilter(IntPtr layer, IntPtr geom);
    [DllImport(Lib)] internal static extern void OGR_L_SetSpatialFilterRect(IntPtr layer, double minX, double minY, double maxX, double maxY);
    [DllImport(Lib)] internal static extern int OGR_L_CreateFeature(IntPtr layer, IntPtr feature);

    // ---- OGR: definitions and features ----
    [DllImport(Lib)] internal static extern int OGR_FD_GetFieldCount(IntPtr defn);
    [DllImport(Lib)] internal static extern IntPtr OGR_FD_GetFieldDefn(IntPtr defn, int i);
    [DllImport(Lib)] internal static extern uint OGR_FD_GetGeomType(IntPtr defn);
    [DllImport(Lib)] internal static extern IntPtr OGR_Fld_GetNameRef(IntPtr fld);
    [DllImport(Lib)] internal static extern int OGR_Fld_GetType(IntPtr fld);
    [DllImport(Lib)] internal static extern IntPtr OGR_GetFieldTypeName(int type);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_Create(IntPtr defn);
    [DllImport(Lib)] internal static extern void OGR_F_Destroy(IntPtr feature);
    [DllImport(Lib)] internal static extern long OGR_F_GetFID(IntPtr feature);
    [DllImport(Lib)] internal static extern int OGR_F_GetFieldIndex(IntPtr feature, string name);
    [DllImport(Lib)] internal static extern int OGR_F_GetFieldAsInteger(IntPtr feature, int i);
    [DllImport(Lib)] internal static extern long OGR_F_GetFieldAsInteger64(IntPtr feature, int i);
    [DllImport(Lib)] internal static extern double OGR_F_GetFieldAsDouble(IntPtr feature, int i);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_GetFieldAsString(IntPtr feature, int i);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_GetFieldAsIntegerList(IntPtr feature, int i, out int count);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_GetFieldAsDoubleList(IntPtr feature, int i, out int count);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_GetFieldAsStringList(IntPtr feature, int i);
    [DllImport(Lib)] internal static extern int OGR_F_GetFieldAsDateTimeEx(IntPtr feature, int i, out int y, out int m, out int d, out int h, out int mi, out float s, out int tz);
    [DllImport(Lib)] internal static extern IntPtr OGR_F_GetGeometryRef(IntPtr feature);
    [DllImport(Lib)] internal static extern int OGR_F_SetGeometry(IntPtr feature, IntPtr geom);

    // ---- OGR: geometries ----
    [DllImport(Lib)] internal static extern IntPtr OGR_G_CreateGeometry(uint type);
    [DllImport(Lib)] internal static extern void OGR_G_DestroyGeometry(IntPtr geom);
    [DllImport(Lib)] internal static extern int OGR_G_AddGeometry(IntPtr geom, IntPtr other);
    [DllImport(Lib)] internal static extern void OGR_G_AddPoint(IntPtr geom, double x, double y, double z);
    [DllImport(Lib)] internal static extern void OGR_G_AddPoint_2D(IntPtr geom, double x, double y);
    [DllImport(Lib)] internal static extern void OGR_G_SetPoint(IntPtr geom, int i, double x, double y, double z);
    [DllImport(Lib)] internal static extern void OGR_G_CloseRings(IntPtr geom);
    [DllImport(Lib)] internal static extern int OGR_G_GetGeometryCount(IntPtr geom);
    [DllImport(Lib)] internal static extern IntPtr OGR_G_GetGeometryRef(IntPtr geom, int i);
    [DllImport(Lib)] internal static extern uint OGR_G_GetGeometryType(IntPtr geom);
    [DllImport(Lib)] internal static extern int OGR_G_GetPointCount(IntPtr geom);
    [DllImport(Lib)] internal static extern void OGR_G_GetPoint(IntPtr geom, int i, out double x, out double y, out double z);

    // ---- OSR ----
    [DllImport(Lib)] internal static extern void OSRSetPROJSearchPaths(IntPtr paths);
    [DllImport(Lib)] internal static extern IntPtr OSRNewSpatialReference(string wkt);
    [DllImport(Lib)] internal static extern IntPtr OSRClone(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRReference(IntPtr srs);
    [DllImport(Lib)] internal static extern void OSRRelease(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRExportToProj4(IntPtr srs, out IntPtr result);
    [DllImport(Lib)] internal static extern int OSRExportToWktEx(IntPtr srs, out IntPtr result, IntPtr options);
    [DllImport(Lib)] internal static extern IntPtr OSRGetAttrValue(IntPtr srs, string name, int child);
    [DllImport(Lib)] internal static extern double OSRGetLinearUnits(IntPtr srs, out IntPtr name);
    [DllImport(Lib)] internal static extern int OSRImportFromWkt(IntPtr srs, ref IntPtr wkt);
    [DllImport(Lib)] internal static extern int OSRImportFromESRI(IntPtr srs, IntPtr lines);
    [DllImport(Lib)] internal static extern int OSRImportFromEPSG(IntPtr srs, int code);
    [DllImport(Lib)] internal static extern int OSRImportFromProj4(IntPtr srs, string proj4);
    [DllImport(Lib)] internal static extern int OSRIsGeographic(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRIsProjected(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRIsVertical(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRIsSameEx(IntPtr a, IntPtr b, IntPtr options);
    [DllImport(Lib)] internal static extern int OSRMorphToESRI(IntPtr srs);
    [DllImport(Lib)] internal static extern int OSRMorphFromESRI(IntPtr srs);
    [DllImport(Lib)] internal static extern void OSRSetAxisMappingStrategy(IntPtr srs, int strategy);
    [DllImport(Lib)] internal static extern int OSRSetVertCS(IntPtr srs, string csName, string datumName, int datumType);
    [DllImport(Lib)] internal static extern int OSRValidate(IntPtr srs);
    [DllImport(Lib)] internal static extern IntPtr OCTNewCoordinateTransformation(IntPtr src, IntPtr dst);
    [DllImport(Lib)] internal static extern void OCTDestroyCoordinateTransformation(IntPtr ct);
    [DllImport(Lib)] internal static extern int OCTTransformEx(IntPtr ct, int count, [In, Out] double[] x, [In, Out] double[] y, [In, Out] double[] z, [Out] int[] success);
    [DllImport(Lib)] internal static extern IntPtr OCTNewCoordinateTransformationOptions();
    [DllImport(Lib)] internal static extern void OCTDestroyCoordinateTransformationOptions(HandleRef options);
    [DllImport(Lib)] internal static extern int OCTCoordinateTransformationOptionsSetAreaOfInterest(HandleRef options, double west, double south, double east, double north);
    [DllImport(Lib)] internal static extern int OCTCoordinateTransformationOptionsSetOperation(HandleRef options, string operation, int reverse);
}
