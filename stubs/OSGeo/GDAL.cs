// Stand-in for the managed GDAL raster bindings (OSGeo.GDAL): the classes and members the tree
// calls, each handing on to libgdal's C API (see Native.cs).
using System.Runtime.InteropServices;
using static OSGeo.Native;

namespace OSGeo.GDAL;

public enum Access { GA_ReadOnly = 0, GA_Update = 1 }

/// <summary>GDALDataType values of gdal.h.</summary>
public enum DataType
{
    GDT_Byte = 1, GDT_UInt16 = 2, GDT_Int16 = 3, GDT_UInt32 = 4, GDT_Int32 = 5,
    GDT_Float32 = 6, GDT_Float64 = 7
}

/// <summary>GDALResampleAlg values of gdalwarper.h.</summary>
public enum ResampleAlg { GRA_NearestNeighbour = 0 }

public static class Gdal
{
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate int GDALProgressFuncDelegate(double complete, IntPtr message, IntPtr data);

    public static void AllRegister() => GDALAllRegister();
    public static void GDALDestroyDriverManager() => Native.GDALDestroyDriverManager();
    public static void SetCacheMax(long bytes) => GDALSetCacheMax64(bytes);
    public static void SetConfigOption(string key, string value) => CPLSetConfigOption(key, value);
    public static void UseExceptions() => Native.UseExceptions = true;
    public static void DontUseExceptions() => Native.UseExceptions = false;

    public static int GetDriverCount() => GDALGetDriverCount();
    public static Driver GetDriver(int i) => Driver.Wrap(GDALGetDriver(i));
    public static Driver GetDriverByName(string name) => Driver.Wrap(GDALGetDriverByName(name));

    public static Dataset Open(string name, Access access) => Dataset.Wrap(CheckHandle(GDALOpen(name, (int)access)));
    public static Dataset OpenShared(string name, Access access) => Dataset.Wrap(CheckHandle(GDALOpenShared(name, (int)access)));

    public static Dataset OpenEx(string name, uint flags, string[] allowedDrivers, string[] openOptions, string[] siblingFiles)
    {
        using var drivers = new Csl(allowedDrivers);
        using var options = new Csl(openOptions);
        using var siblings = new Csl(siblingFiles);
        return Dataset.Wrap(CheckHandle(GDALOpenEx(name, flags, drivers.Ptr, options.Ptr, siblings.Ptr)));
    }

    public static Dataset AutoCreateWarpedVRT(Dataset src, string srcWkt, string dstWkt, ResampleAlg resampling, double maxError)
        => Dataset.Wrap(CheckHandle(GDALAutoCreateWarpedVRT(src.Handle, srcWkt, dstWkt, (int)resampling, maxError, IntPtr.Zero)));

    public static string GDALInfo(Dataset ds, GDALInfoOptions options) => TakeStr(Native.GDALInfo(ds.Handle, options.Handle));

    // Virtual file system
    public static IntPtr VSIFOpenExL(string name, string access, int setError, string[] options)
    {
        using var opts = new Csl(options);
        return VSIFOpenEx2L(name, access, setError, opts.Ptr);
    }
    public static uint VSIFWriteL(IntPtr buffer, int size, int count, IntPtr fp)
        => (uint)Native.VSIFWriteL(buffer, (UIntPtr)size, (UIntPtr)count, fp);
    public static int VSIFCloseL(IntPtr fp) => Native.VSIFCloseL(fp);
    public static int Unlink(string name) => VSIUnlink(name);
}

/// <summary>Arguments of gdalinfo, parsed by GDAL.</summary>
public sealed class GDALInfoOptions : IDisposable
{
    internal IntPtr Handle;
    public GDALInfoOptions(string[] args)
    {
        using var argv = new Csl(args);
        Handle = CheckHandle(GDALInfoOptionsNew(argv.Ptr, IntPtr.Zero));
    }
    public void Dispose()
    {
        if (Handle != IntPtr.Zero) GDALInfoOptionsFree(Handle);
        Handle = IntPtr.Zero;
    }
    ~GDALInfoOptions() => Dispose();
}

/// <summary>A GDAL driver; drivers belong to GDAL's driver manager, so Dispose frees nothing.</summary>
public sealed class Driver : IDisposable
{
    internal readonly IntPtr Handle;
    Driver(IntPtr h) => Handle = h;
    internal static Driver Wrap(IntPtr h) => h == IntPtr.Zero ? null : new Driver(h);

    public string ShortName => Str(GDALGetDriverShortName(Handle));
    public string LongName => Str(GDALGetDriverLongName(Handle));

    public Dataset Create(string name, int xSize, int ySize, int bands, DataType type, string[] options)
    {
        using var opts = new Csl(options);
        return Dataset.Wrap(CheckHandle(GDALCreate(Handle, name, xSize, ySize, bands, (int)type, opts.Ptr)));
    }

    public void Dispose() { }
}

/// <summary>An open GDAL dataset; Dispose closes it (a shared dataset closes with its last user).</summary>
public class Dataset : IDisposable
{
    internal IntPtr Handle;
    internal Dataset(IntPtr h) => Handle = h;
    internal static Dataset Wrap(IntPtr h) => h == IntPtr.Zero ? null : new Dataset(h);

    public int RasterXSize => GDALGetRasterXSize(Handle);
    public int RasterYSize => GDALGetRasterYSize(Handle);
    public int RasterCount => GDALGetRasterCount(Handle);

    public Driver GetDriver() => Driver.Wrap(GDALGetDatasetDriver(Handle));
    public Band GetRasterBand(int i) => Band.Wrap(CheckHandle(GDALGetRasterBand(Handle, i)), this);

    public void GetGeoTransform(double[] geoTransform) => GDALGetGeoTransform(Handle, geoTransform);
    public int SetGeoTransform(double[] geoTransform) => CheckErr(GDALSetGeoTransform(Handle, geoTransform));
    public string GetProjection() => Str(GDALGetProjectionRef(Handle));
    public string GetProjectionRef() => Str(GDALGetProjectionRef(Handle));
    public int SetProjection(string wkt) => CheckErr(GDALSetProjection(Handle, wkt));

    public string[] GetFileList()
    {
        var list = GDALGetFileList(Handle);
        var files = StrList(list);
        CSLDestroy(list);
        return files;
    }

    public string[] GetMetadata(string domain) => StrList(GDALGetMetadata(Handle, domain));
    public string GetMetadataItem(string name, string domain) => Str(GDALGetMetadataItem(Handle, name, domain));
    public int SetMetadataItem(string name, string value, string domain) => CheckErr(GDALSetMetadataItem(Handle, name, value, domain));

    public void Dispose()
    {
        if (Handle != IntPtr.Zero) GDALClose(Handle);
        Handle = IntPtr.Zero;
    }
}

/// <summary>A raster band; it belongs to its dataset, so Dispose frees nothing.</summary>
public sealed class Band : IDisposable
{
    internal readonly IntPtr Handle;
    readonly Dataset _owner; // keeps the dataset alive while the band is used
    Band(IntPtr h, Dataset owner) { Handle = h; _owner = owner; }
    internal static Band Wrap(IntPtr h, Dataset owner) => h == IntPtr.Zero ? null : new Band(h, owner);

    public int XSize => GDALGetRasterBandXSize(Handle);
    public int YSize => GDALGetRasterBandYSize(Handle);
    public DataType DataType => (DataType)GDALGetRasterDataType(Handle);

    public void GetBlockSize(out int xSize, out int ySize) => GDALGetBlockSize(Handle, out xSize, out ySize);
    public void GetNoDataValue(out double value, out int hasValue) => value = GDALGetRasterNoDataValue(Handle, out hasValue);
    public string GetUnitType() => Str(GDALGetRasterUnitType(Handle));
    public ColorTable GetRasterColorTable() => ColorTable.Wrap(GDALGetRasterColorTable(Handle), this);

    public string[] GetMetadata(string domain) => StrList(GDALGetMetadata(Handle, domain));
    public string GetMetadataItem(string name, string domain) => Str(GDALGetMetadataItem(Handle, name, domain));
    public int SetMetadataItem(string name, string value, string domain) => CheckErr(GDALSetMetadataItem(Handle, name, value, domain));

    public int GetStatistics(int approxOk, int force, out double min, out double max, out double mean, out double stddev)
        => CheckErr(GDALGetRasterStatistics(Handle, approxOk, force, out min, out max, out mean, out stddev));
    public int SetStatistics(double min, double max, double mean, double stddev)
        => CheckErr(GDALSetRasterStatistics(Handle, min, max, mean, stddev));

    public int GetHistogram(double min, double max, int buckets, int[] histogram, int includeOutOfRange, int approxOk,
        Gdal.GDALProgressFuncDelegate callback, string callbackData)
    {
        var counts = new ulong[buckets];
        // The callbackData argument is ignored in this stub, and the callback always gets a null
        // data pointer. GDAL's bindings pass callbackData on to the callback.
        int err = CheckErr(GDALGetRasterHistogramEx(Handle, min, max, buckets, counts, includeOutOfRange, approxOk, callback, IntPtr.Zero));
        for (int i = 0; i < buckets && i < histogram.Length; i++) histogram[i] = (int)counts[i];
        GC.KeepAlive(callback);
        return err;
    }

    public int GetDefaultHistogram(out double min, out double max, out int buckets, out int[] histogram, int force,
        Gdal.GDALProgressFuncDelegate callback, string callbackData)
    {
        // As in GetHistogram, this stub ignores callbackData and gives the callback a null data
        // pointer, while GDAL's bindings pass callbackData on to it.
        int err = CheckErr(GDALGetDefaultHistogramEx(Handle, out min, out max, out buckets, out IntPtr counts, force, callback, IntPtr.Zero));
        histogram = new int[counts == IntPtr.Zero ? 0 : buckets];
        for (int i = 0; i < histogram.Length; i++) histogram[i] = (int)Marshal.ReadInt64(counts, i * 8);
        if (counts != IntPtr.Zero) VSIFree(counts);
        GC.KeepAlive(callback);
        return err;
    }

    public int SetDefaultHistogram(double min, double max, int buckets, int[] histogram)
        => CheckErr(GDALSetDefaultHistogramEx(Handle, min, max, buckets, histogram.Select(c => (ulong)c).ToArray()));

    public int ReadRaster(int xOff, int yOff, int xSize, int ySize, byte[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        => Read(xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Byte, pixelSpace, lineSpace);
    public int ReadRaster(int xOff, int yOff, int xSize, int ySize, short[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        => Read(xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Int16, pixelSpace, lineSpace);
    public int ReadRaster(int xOff, int yOff, int xSize, int ySize, int[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        => Read(xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Int32, pixelSpace, lineSpace);
    public int ReadRaster(int xOff, int yOff, int xSize, int ySize, float[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        => Read(xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Float32, pixelSpace, lineSpace);
    public int ReadRaster(int xOff, int yOff, int xSize, int ySize, double[] buffer, int bufXSize, int bufYSize, int pixelSpace, int lineSpace)
        => Read(xOff, yOff, xSize, ySize, buffer, bufXSize, bufYSize, DataType.GDT_Float64, pixelSpace, lineSpace);

    int Read<T>(int xOff, int yOff, int xSize, int ySize, T[] buffer, int bufXSize, int bufYSize, DataType type, int pixelSpace, int lineSpace) where T : unmanaged
    {
        if ((long)bufXSize * bufYSize > buffer.Length) throw new ArgumentException("Buffer is too small for the requested window.");
        unsafe
        {
            fixed (T* p = buffer)
            {
                return CheckErr(GDALRasterIO(Handle, 0, xOff, yOff, xSize, ySize, (IntPtr)p, bufXSize, bufYSize, (int)type, pixelSpace, lineSpace));
            }
        }
    }

    public void Dispose() { }
}

/// <summary>A band's colour table; it belongs to the band.</summary>
public sealed class ColorTable : IDisposable
{
    readonly IntPtr _handle;
    readonly Band _owner;
    ColorTable(IntPtr h, Band owner) { _handle = h; _owner = owner; }
    internal static ColorTable Wrap(IntPtr h, Band owner) => h == IntPtr.Zero ? null : new ColorTable(h, owner);

    public int GetCount() => GDALGetColorEntryCount(_handle);

    public ColorEntry GetColorEntry(int i)
    {
        var p = GDALGetColorEntry(_handle, i);
        if (p == IntPtr.Zero) return null;
        return new ColorEntry
        {
            c1 = Marshal.ReadInt16(p, 0),
            c2 = Marshal.ReadInt16(p, 2),
            c3 = Marshal.ReadInt16(p, 4),
            c4 = Marshal.ReadInt16(p, 6)
        };
    }

    public void Dispose() { }
}

/// <summary>One GDALColorEntry (four shorts).</summary>
public sealed class ColorEntry
{
    public short c1, c2, c3, c4;
}
