// Replacement for an outside TIFF library that is not in the tree: the GeoTIFF and GDAL tags that
// LibTiff.NET does not know, registered with it so they can be read and written.
using BitMiracle.LibTiff.Classic;

namespace GeoTiffReading;

public static class GeoTags
{
    public const int ModelPixelScale = 33550, ModelTiePoint = 33922, GeoKeyDirectory = 34735,
        GeoDoubleParams = 34736, GeoAsciiParams = 34737, GdalMetadata = 42112, GdalNoData = 42113;

    public static readonly TiffFieldInfo[] Fields =
    [
        new((TiffTag)ModelPixelScale, -1, -1, TiffType.DOUBLE, FieldBit.Custom, true, true, "ModelPixelScale"),
        new((TiffTag)ModelTiePoint, -1, -1, TiffType.DOUBLE, FieldBit.Custom, true, true, "ModelTiePoint"),
        new((TiffTag)GeoKeyDirectory, -1, -1, TiffType.SHORT, FieldBit.Custom, true, true, "GeoKeyDirectory"),
        new((TiffTag)GeoDoubleParams, -1, -1, TiffType.DOUBLE, FieldBit.Custom, true, true, "GeoDoubleParams"),
        new((TiffTag)GeoAsciiParams, -1, -1, TiffType.ASCII, FieldBit.Custom, true, false, "GeoAsciiParams"),
        new((TiffTag)GdalMetadata, -1, -1, TiffType.ASCII, FieldBit.Custom, true, false, "GDALMetadata"),
        new((TiffTag)GdalNoData, -1, -1, TiffType.ASCII, FieldBit.Custom, true, false, "GDALNoData"),
    ];

    private static Tiff.TiffExtendProc _parent;
    private static int _registered;

    /// <summary>Adds the fields to every TIFF opened from now on, after any other extender ran, and
    /// only those still unknown, so a second registration elsewhere does not add them twice.</summary>
    public static void Register()
    {
        if (Interlocked.Exchange(ref _registered, 1) == 1) return;
        _parent = Tiff.SetTagExtender(tif =>
        {
            _parent?.Invoke(tif);
            var missing = Fields.Where(f => tif.FindFieldInfo(f.Tag, TiffType.ANY) == null).ToArray();
            if (missing.Length > 0) tif.MergeFieldInfo(missing, missing.Length);
        });
    }

    /// <summary>The values of a tag in the current directory: a string for ASCII tags, else an array
    /// of numbers; null when the directory does not hold the tag.</summary>
    public static object Read(Tiff tif, TiffTag tag)
    {
        var v = tif.GetField(tag);
        if (v == null) return null;
        var info = tif.FindFieldInfo(tag, TiffType.ANY);
        if (info?.Type == TiffType.ASCII) return v[^1].ToString().TrimEnd('\0');
        if (info?.Type == TiffType.SHORT) return v[^1].ToShortArray();
        return v[^1].ToDoubleArray();
    }
}
