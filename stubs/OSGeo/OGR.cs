// Stand-in for the managed OGR vector bindings (OSGeo.OGR): the classes and members the tree
// calls, each handing on to libgdal's C API (see Native.cs). Data sources are GDAL datasets
// opened for vector access.
using System.Runtime.InteropServices;
using OSGeo.OSR;
using static OSGeo.Native;

namespace OSGeo.OGR;

/// <summary>OGRwkbGeometryType values of ogr_core.h.</summary>
public enum wkbGeometryType : uint
{
    /// <summary>
    /// Only the point, line, polygon and multi kinds in plain, M, ZM and 25D forms, plus wkbNone
    /// and wkbLinearRing, are listed here. The OSGeo.OGR enum also names wkbUnknown (0),
    /// wkbGeometryCollection (7) and the curve and surface types. GetGeomType and GetGeometryType
    /// still cast such codes, so they come back as unnamed enum values.
    /// </summary>
    wkbPoint = 1, wkbLineString = 2, wkbPolygon = 3, wkbMultiPoint = 4, wkbMultiLineString = 5,
    wkbMultiPolygon = 6, wkbNone = 100, wkbLinearRing = 101,
    wkbPointM = 2001, wkbLineStringM = 2002, wkbPolygonM = 2003, wkbMultiPointM = 2004, wkbMultiLineStringM = 2005, wkbMultiPolygonM = 2006,
    wkbPointZM = 3001, wkbLineStringZM = 3002, wkbPolygonZM = 3003, wkbMultiPointZM = 3004, wkbMultiLineStringZM = 3005, wkbMultiPolygonZM = 3006,
    wkbPoint25D = 0x80000001, wkbLineString25D = 0x80000002, wkbPolygon25D = 0x80000003, wkbMultiPoint25D = 0x80000004,
    wkbMultiLineString25D = 0x80000005, wkbMultiPolygon25D = 0x80000006
}

public static class Ogr
{
    public const int OGRERR_CORRUPT_DATA = 5;
    public const int OGRERR_UNSUPPORTED_SRS = 7;

    const uint GDAL_OF_UPDATE = 0x01, GDAL_OF_VECTOR = 0x04, GDAL_OF_SHARED = 0x20;

    public static void RegisterAll() => OGRRegisterAll();
    public static Driver GetDriverByName(string name) => Driver.Wrap(GDALGetDriverByName(name));

    public static DataSource OpenShared(string name, int update)
        => DataSource.Wrap(CheckHandle(GDALOpenEx(name, GDAL_OF_VECTOR | GDAL_OF_SHARED | (update != 0 ? GDAL_OF_UPDATE : 0), IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)));
}

/// <summary>A vector driver; it belongs to GDAL's driver manager, so Dispose frees nothing.</summary>
public sealed class Driver : IDisposable
{
    internal readonly IntPtr Handle;
    Driver(IntPtr h) => Handle = h;
    internal static Driver Wrap(IntPtr h) => h == IntPtr.Zero ? null : new Driver(h);

    public DataSource CreateDataSource(string name, string[] options)
    {
        using var opts = new Csl(options);
        // A vector data source has no raster size, bands or pixel type (GDT_Unknown).
        return DataSource.Wrap(CheckHandle(GDALCreate(Handle, name, 0, 0, 0, 0, opts.Ptr)));
    }

    public void Dispose() { }
}

/// <summary>An open vector data source; Dispose closes it (a shared one closes with its last user).</summary>
public sealed class DataSource : IDisposable
{
    internal IntPtr Handle;
    DataSource(IntPtr h) => Handle = h;
    internal static DataSource Wrap(IntPtr h) => h == IntPtr.Zero ? null : new DataSource(h);

    public Driver GetDriver() => Driver.Wrap(GDALGetDatasetDriver(Handle));
    public int GetLayerCount() => GDALDatasetGetLayerCount(Handle);
    public Layer GetLayerByIndex(int i) => Layer.Wrap(GDALDatasetGetLayer(Handle, i), this);
    public Layer GetLayerByName(string name) => Layer.Wrap(GDALDatasetGetLayerByName(Handle, name), this);

    public Layer ExecuteSQL(string sql, Geometry spatialFilter, string dialect)
        => Layer.Wrap(GDALDatasetExecuteSQL(Handle, sql, spatialFilter?.Handle ?? IntPtr.Zero, dialect), this);

    public void ReleaseResultSet(Layer layer)
    {
        if (layer?.Handle is IntPtr h && h != IntPtr.Zero) GDALDatasetReleaseResultSet(Handle, h);
    }

    public Layer CreateLayer(string name, SpatialReference srs, wkbGeometryType type, string[] options)
    {
        using var opts = new Csl(options);
        return Layer.Wrap(CheckHandle(GDALDatasetCreateLayer(Handle, name, srs?.Handle ?? IntPtr.Zero, (uint)type, opts.Ptr)), this);
    }

    public void Dispose()
    {
        if (Handle != IntPtr.Zero) GDALClose(Handle);
        Handle = IntPtr.Zero;
    }
}

/// <summary>A layer; it belongs to its data source, so Dispose frees nothing.</summary>
public sealed class Layer : IDisposable
{
    internal readonly IntPtr Handle;
    readonly DataSource _owner;
    Layer(IntPtr h, DataSource owner) { Handle = h; _owner = owner; }
    internal static Layer Wrap(IntPtr h, DataSource owner) => h == IntPtr.Zero ? null : new Layer(h, owner);

    public string GetName() => Str(OGR_L_GetName(Handle));
    public long GetFeatureCount(int force) => OGR_L_GetFeatureCount(Handle, force);
    public string GetGeometryColumn() => Str(OGR_L_GetGeometryColumn(Handle));
    public FeatureDefn GetLayerDefn() => FeatureDefn.Wrap(OGR_L_GetLayerDefn(Handle));
    public Feature GetNextFeature() => Feature.Wrap(OGR_L_GetNextFeature(Handle));
    public void ResetReading() => OGR_L_ResetReading(Handle);
    public void SetSpatialFilter(Geometry filter) => OGR_L_SetSpatialFilter(Handle, filter?.Handle ?? IntPtr.Zero);
    public void SetSpatialFilterRect(double minX, double minY, double maxX, double maxY) => OGR_L_SetSpatialFilterRect(Handle, minX, minY, maxX, maxY);
    public int CreateFeature(Feature feature) => CheckOgrErr(OGR_L_CreateFeature(Handle, feature.Handle));

    /// <summary>The layer's spatial reference, with a reference of its own that Dispose releases.</summary>
    public SpatialReference GetSpatialRef()
    {
        var h = OGR_L_GetSpatialRef(Handle);
        if (h == IntPtr.Zero) return null;
        OSRReference(h);
        return new SpatialReference(h);
    }

    public void Dispose() { }
}

/// <summary>A layer's feature definition; it belongs to the layer.</summary>
public sealed class FeatureDefn : IDisposable
{
    internal readonly IntPtr Handle;
    FeatureDefn(IntPtr h) => Handle = h;
    internal static FeatureDefn Wrap(IntPtr h) => h == IntPtr.Zero ? null : new FeatureDefn(h);

    public int GetFieldCount() => OGR_FD_GetFieldCount(Handle);
    public FieldDefn GetFieldDefn(int i) => FieldDefn.Wrap(OGR_FD_GetFieldDefn(Handle, i));
    public wkbGeometryType GetGeomType() => (wkbGeometryType)OGR_FD_GetGeomType(Handle);
    public void Dispose() { }
}

/// <summary>A field definition; it belongs to its feature definition.</summary>
public sealed class FieldDefn : IDisposable
{
    readonly IntPtr _handle;
    FieldDefn(IntPtr h) => _handle = h;
    internal static FieldDefn Wrap(IntPtr h) => h == IntPtr.Zero ? null : new FieldDefn(h);

    public string GetName() => Str(OGR_Fld_GetNameRef(_handle));
    public string GetTypeName() => Str(OGR_GetFieldTypeName(OGR_Fld_GetType(_handle)));
    public void Dispose() { }
}

/// <summary>A feature; one made here or read from a layer is owned and destroyed by Dispose.</summary>
public sealed class Feature : IDisposable
{
    internal IntPtr Handle;
    Feature(IntPtr h) => Handle = h;
    internal static Feature Wrap(IntPtr h) => h == IntPtr.Zero ? null : new Feature(h);

    public Feature(FeatureDefn defn) => Handle = CheckHandle(OGR_F_Create(defn.Handle));

    public long GetFID() => OGR_F_GetFID(Handle);
    public int GetFieldIndex(string name) => OGR_F_GetFieldIndex(Handle, name);
    public int GetFieldAsInteger(int i) => OGR_F_GetFieldAsInteger(Handle, i);
    public long GetFieldAsInteger64(int i) => OGR_F_GetFieldAsInteger64(Handle, i);
    public double GetFieldAsDouble(int i) => OGR_F_GetFieldAsDouble(Handle, i);
    public string GetFieldAsString(int i) => Str(OGR_F_GetFieldAsString(Handle, i));
    public string[] GetFieldAsStringList(int i) => StrList(OGR_F_GetFieldAsStringList(Handle, i));

    public int[] GetFieldAsIntegerList(int i, out int count)
    {
        var p = OGR_F_GetFieldAsIntegerList(Handle, i, out count);
        var values = new int[p == IntPtr.Zero ? 0 : count];
        if (values.Length > 0) Marshal.Copy(p, values, 0, count);
        return values;
    }

    public double[] GetFieldAsDoubleList(int i, out int count)
    {
        var p = OGR_F_GetFieldAsDoubleList(Handle, i, out count);
        var values = new double[p == IntPtr.Zero ? 0 : count];
        if (values.Length > 0) Marshal.Copy(p, values, 0, count);
        return values;
    }

    public void GetFieldAsDateTime(int i, out int year, out int month, out int day, out int hour, out int minute, out float second, out int tzFlag)
    {
        if (OGR_F_GetFieldAsDateTimeEx(Handle, i, out year, out month, out day, out hour, out minute, out second, out tzFlag) == 0)
        {
            year = month = day = hour = minute = tzFlag = 0;
            second = 0;
        }
    }

    /// <summary>The feature's geometry; it stays the feature's, so its Dispose frees nothing.</summary>
    public Geometry GetGeometryRef() => Geometry.WrapRef(OGR_F_GetGeometryRef(Handle), this);
    public int SetGeometry(Geometry geom) => CheckOgrErr(OGR_F_SetGeometry(Handle, geom?.Handle ?? IntPtr.Zero));

    public void Dispose()
    {
        if (Handle != IntPtr.Zero) OGR_F_Destroy(Handle);
        Handle = IntPtr.Zero;
    }
}

/// <summary>An OGR geometry; one made by the constructor is owned and destroyed by Dispose.</summary>
public sealed class Geometry : IDisposable
{
    internal IntPtr Handle;
    readonly bool _owned;
    readonly object _owner;
    Geometry(IntPtr h, object owner) { Handle = h; _owner = owner; }
    internal static Geometry WrapRef(IntPtr h, object owner) => h == IntPtr.Zero ? null : new Geometry(h, owner);

    public Geometry(wkbGeometryType type)
    {
        Handle = CheckHandle(OGR_G_CreateGeometry((uint)type));
        _owned = true;
    }

    public int AddGeometry(Geometry other) => CheckOgrErr(OGR_G_AddGeometry(Handle, other.Handle));
    public void AddPoint(double x, double y, double z) => OGR_G_AddPoint(Handle, x, y, z);
    public void AddPoint_2D(double x, double y) => OGR_G_AddPoint_2D(Handle, x, y);
    public void SetPoint(int i, double x, double y, double z) => OGR_G_SetPoint(Handle, i, x, y, z);
    public void CloseRings() => OGR_G_CloseRings(Handle);
    public int GetGeometryCount() => OGR_G_GetGeometryCount(Handle);
    public Geometry GetGeometryRef(int i) => WrapRef(OGR_G_GetGeometryRef(Handle, i), this);
    public wkbGeometryType GetGeometryType() => (wkbGeometryType)OGR_G_GetGeometryType(Handle);
    public int GetPointCount() => OGR_G_GetPointCount(Handle);

    public void GetPoint_2D(int i, double[] xy)
    {
        OGR_G_GetPoint(Handle, i, out xy[0], out xy[1], out _);
    }

    public void Dispose()
    {
        if (_owned && Handle != IntPtr.Zero) OGR_G_DestroyGeometry(Handle);
        Handle = IntPtr.Zero;
    }
}
