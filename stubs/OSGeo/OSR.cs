// Stand-in for the managed OSR spatial-reference bindings (OSGeo.OSR): the classes and members the
// tree calls, and the OsrPINVOKE entry points that the generated AreaOfUse and
// CoordinateTransformationOptions files of GeospatialGDALAssist call, all handing on to libgdal's C API.
using System.Runtime.InteropServices;
using static OSGeo.Native;

namespace OSGeo.OSR;

/// <summary>OSRAxisMappingStrategy values of ogr_srs_api.h.</summary>
public enum AxisMappingStrategy { OAMS_TRADITIONAL_GIS_ORDER = 0 }

public static class Osr
{
    public static void SetPROJSearchPath(string path)
    {
        using var paths = new Csl(new[] { path });
        OSRSetPROJSearchPaths(paths.Ptr);
    }
}

/// <summary>A reference-counted OGRSpatialReference; Dispose releases this wrapper's reference.</summary>
public sealed class SpatialReference : IDisposable
{
    internal IntPtr Handle;
    internal SpatialReference(IntPtr owned) => Handle = owned;

    public SpatialReference(string wkt) => Handle = CheckHandle(OSRNewSpatialReference(string.IsNullOrEmpty(wkt) ? null : wkt));

    public SpatialReference Clone() => new SpatialReference(CheckHandle(OSRClone(Handle)));

    public int ImportFromWkt(ref string wkt)
    {
        IntPtr buffer = Marshal.StringToCoTaskMemUTF8(wkt ?? "");
        try
        {
            IntPtr cursor = buffer;
            int err = OSRImportFromWkt(Handle, ref cursor);
            wkt = Str(cursor);
            return CheckOgrErr(err);
        }
        finally { Marshal.FreeCoTaskMem(buffer); }
    }

    public int ImportFromESRI(string[] prjLines)
    {
        using var lines = new Csl(prjLines);
        return CheckOgrErr(OSRImportFromESRI(Handle, lines.Ptr));
    }

    public int ImportFromEPSG(int code) => CheckOgrErr(OSRImportFromEPSG(Handle, code));
    public int ImportFromProj4(string proj4) => CheckOgrErr(OSRImportFromProj4(Handle, proj4));

    public int ExportToWkt(out string wkt, string[] options)
    {
        using var opts = new Csl(options);
        int err = OSRExportToWktEx(Handle, out IntPtr result, opts.Ptr);
        wkt = TakeStr(result) ?? "";
        return CheckOgrErrAlways(err);
    }

    public int ExportToProj4(out string proj4)
    {
        int err = OSRExportToProj4(Handle, out IntPtr result);
        proj4 = TakeStr(result) ?? "";
        return CheckOgrErrAlways(err);
    }

    /// <summary>Exports report failure by exception, as their callers expect.</summary>
    static int CheckOgrErrAlways(int err)
    {
        if (err != 0)
        {
            var msg = LastError();
            throw new ApplicationException(string.IsNullOrEmpty(msg) ? "OGR Error: " + err : msg);
        }
        return err;
    }

    public string GetAttrValue(string name, int child) => Str(OSRGetAttrValue(Handle, name, child));

    public string GetLinearUnitsName()
    {
        OSRGetLinearUnits(Handle, out IntPtr name);
        return Str(name);
    }

    public int IsGeographic() => OSRIsGeographic(Handle);
    public int IsProjected() => OSRIsProjected(Handle);
    public int IsVertical() => OSRIsVertical(Handle);

    public int IsSame(SpatialReference other, string[] options)
    {
        using var opts = new Csl(options);
        return OSRIsSameEx(Handle, other.Handle, opts.Ptr);
    }

    public int MorphToESRI() => CheckOgrErr(OSRMorphToESRI(Handle));
    public int MorphFromESRI() => CheckOgrErr(OSRMorphFromESRI(Handle));
    public void SetAxisMappingStrategy(AxisMappingStrategy strategy) => OSRSetAxisMappingStrategy(Handle, (int)strategy);
    public int SetVertCS(string csName, string datumName, int datumType) => CheckOgrErr(OSRSetVertCS(Handle, csName, datumName, datumType));

    /// <summary>The OGRErr of the validation is the result (0 when valid).</summary>
    public int Validate() => OSRValidate(Handle);

    public void Dispose()
    {
        if (Handle != IntPtr.Zero) OSRRelease(Handle);
        Handle = IntPtr.Zero;
    }
}

/// <summary>A PROJ coordinate operation between two spatial references.</summary>
public sealed class CoordinateTransformation : IDisposable
{
    IntPtr _handle;

    public CoordinateTransformation(SpatialReference src, SpatialReference dst)
    {
        _handle = OCTNewCoordinateTransformation(src.Handle, dst.Handle);
        if (_handle == IntPtr.Zero) throw new ApplicationException(LastError());
    }

    /// <summary>
    /// Transforms the points in place; z may be null. Points PROJ cannot transform are left as it
    /// sets them; only a call where none succeeds is an error.
    /// </summary>
    public void TransformPoints(int count, double[] x, double[] y, double[] z)
    {
        var success = new int[count];
        if (OCTTransformEx(_handle, count, x, y, z, success) == 0 && count > 0 && !success.Contains(1) && UseExceptions)
            throw new ApplicationException(LastError());
    }

    public void Dispose()
    {
        if (_handle != IntPtr.Zero) OCTDestroyCoordinateTransformation(_handle);
        _handle = IntPtr.Zero;
    }
}

/// <summary>
/// The entry points that GeospatialGDALAssist's generated AreaOfUse and CoordinateTransformationOptions classes call.
/// An AreaOfUse is a native block of four doubles and a char* name, allocated by GDAL.
/// </summary>
public static class OsrPINVOKE
{
    const int NameOffset = 4 * sizeof(double);

    public static IntPtr new_AreaOfUse(double west, double south, double east, double north, string name)
    {
        IntPtr p = VSIMalloc((UIntPtr)(NameOffset + IntPtr.Size));
        if (p == IntPtr.Zero) { SWIGPendingException.Set(new OutOfMemoryException()); return p; }
        Marshal.Copy(new[] { west, south, east, north }, 0, p, 4);
        Marshal.WriteIntPtr(p, NameOffset, name == null ? IntPtr.Zero : CPLStrdup(name));
        return p;
    }

    public static void delete_AreaOfUse(HandleRef area)
    {
        IntPtr name = Marshal.ReadIntPtr(area.Handle, NameOffset);
        if (name != IntPtr.Zero) VSIFree(name);
        VSIFree(area.Handle);
    }

    public static double AreaOfUse_west_lon_degree_get(HandleRef area) => ReadDouble(area, 0);
    public static double AreaOfUse_south_lat_degree_get(HandleRef area) => ReadDouble(area, 1);
    public static double AreaOfUse_east_lon_degree_get(HandleRef area) => ReadDouble(area, 2);
    public static double AreaOfUse_north_lat_degree_get(HandleRef area) => ReadDouble(area, 3);
    public static string AreaOfUse_name_get(HandleRef area) => Str(Marshal.ReadIntPtr(area.Handle, NameOffset));

    static double ReadDouble(HandleRef area, int index)
        => BitConverter.Int64BitsToDouble(Marshal.ReadInt64(area.Handle, index * sizeof(double)));

    public static IntPtr new_CoordinateTransformationOptions()
    {
        IntPtr p = OCTNewCoordinateTransformationOptions();
        if (p == IntPtr.Zero) SWIGPendingException.Set(new ApplicationException(LastError()));
        return p;
    }

    public static void delete_CoordinateTransformationOptions(HandleRef options) => OCTDestroyCoordinateTransformationOptions(options);

    public static bool CoordinateTransformationOptions_SetAreaOfInterest(HandleRef options, double west, double south, double east, double north)
        => Call(() => OCTCoordinateTransformationOptionsSetAreaOfInterest(options, west, south, east, north));

    public static bool CoordinateTransformationOptions_SetOperation(HandleRef options, string operation)
        => Call(() => OCTCoordinateTransformationOptionsSetOperation(options, operation, 0));

    /// <summary>Runs a C call returning TRUE/FALSE; GDAL's error of a failed call becomes the pending exception when exceptions are on.</summary>
    static bool Call(Func<int> call)
    {
        CPLErrorReset();
        bool ok = call() != 0;
        if (!ok && UseExceptions && CPLGetLastErrorType() >= 3) SWIGPendingException.Set(new ApplicationException(LastError()));
        return ok;
    }

    /// <summary>An exception raised in a native call, handed to the generated caller, which throws it.</summary>
    public static class SWIGPendingException
    {
        [ThreadStatic] static Exception _pending;
        public static bool Pending => _pending != null;
        internal static void Set(Exception e) => _pending = e;
        public static Exception Retrieve()
        {
            var e = _pending;
            _pending = null;
            return e;
        }
    }
}
