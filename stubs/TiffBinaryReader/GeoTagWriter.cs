// Replacement for an outside TIFF library that is not in the tree: sets GeoTIFF and GDAL tag values
// on a LibTiff.NET directory being written.
using BitMiracle.LibTiff.Classic;

namespace GeoTiffWriting;

public static class GeoTagWriter
{
    /// <summary>A string goes in as ASCII; numbers go in with their count.</summary>
    public static void Write(Tiff tif, TiffTag tag, object values)
    {
        switch (values)
        {
            case string s: tif.SetField(tag, s); break;
            case short[] a: tif.SetField(tag, a.Length, a); break;
            case double[] a: tif.SetField(tag, a.Length, a); break;
            default: throw new NotSupportedException($"Tag {tag}: values of type {values?.GetType()}");
        }
    }
}
