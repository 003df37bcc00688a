// Replacement for an outside TIFF library that is not in the tree: the layout and tags of one TIFF
// directory, as read from a file or as given for writing one.
using System.Globalization;
using BitMiracle.LibTiff.Classic;
using GeoTiffReading;

namespace TiffBinaryReader;

public sealed class TagType
{
    public TagType(int id, string name) { Id = id; Name = name; }
    public int Id { get; }
    public string Name { get; }
}

public sealed class Tag
{
    public Tag(TagType tagType, object values) { TagType = tagType; Values = values; }
    public TagType TagType { get; }
    /// <summary>A string for ASCII tags, else an array of numbers.</summary>
    public object Values { get; }

    public T[] ValuesAs<T>() => Values is Array a
        ? a.Cast<object>().Select(v => (T)Convert.ChangeType(v, typeof(T), CultureInfo.InvariantCulture)).ToArray()
        : [(T)Convert.ChangeType(Values, typeof(T), CultureInfo.InvariantCulture)];
}

public sealed class TagMetadata
{
    public long ImageWidth { get; init; }
    public long ImageHeight { get; init; }
    public int TileWidth { get; init; }
    public int TileHeight { get; init; }
    internal int BitsPerSample { get; init; }
    internal SampleFormat SampleFormat { get; init; }
    /// <summary>True for an overview (reduced-resolution image) of the first directory.</summary>
    internal bool IsReducedResolution { get; init; }
    /// <summary>The GDAL no-data text, or null.</summary>
    public string NoData { get; init; }
    public List<Tag> Tags { get; } = [];

    public int TilesWide => TileWidth == 0 ? 0 : (int)((ImageWidth + TileWidth - 1) / TileWidth);
    public int TilesTall => TileHeight == 0 ? 0 : (int)((ImageHeight + TileHeight - 1) / TileHeight);
    public int TileCount => TilesWide * TilesTall;
    public int NumberCellsPerTile => TileWidth * TileHeight;

    /// <summary>The value that fills tiles never written, as bytes of one cell.</summary>
    internal byte[] FillCell { get; init; }

    /// <summary>A tiled (256 by 256) single-band image of T cells.</summary>
    public static TagMetadata ForWriting<T>(long cols, long rows, bool isReducedResolution, T? noData) where T : unmanaged
    {
        var t = typeof(T);
        var format = t == typeof(float) || t == typeof(double) ? SampleFormat.IEEEFP
            : t == typeof(sbyte) || t == typeof(short) || t == typeof(int) || t == typeof(long) ? SampleFormat.INT
            : SampleFormat.UINT;
        var fill = noData.GetValueOrDefault();
        return new TagMetadata
        {
            ImageWidth = cols, ImageHeight = rows, TileWidth = 256, TileHeight = 256,
            BitsPerSample = System.Runtime.InteropServices.Marshal.SizeOf<T>() * 8, SampleFormat = format,
            IsReducedResolution = isReducedResolution,
            NoData = noData.HasValue ? Convert.ToString(noData.Value, CultureInfo.InvariantCulture) : null,
            FillCell = System.Runtime.InteropServices.MemoryMarshal.AsBytes(new ReadOnlySpan<T>(ref fill)).ToArray(),
        };
    }

    /// <summary>Ties the upper left corner of the image to (left, top), with square cells.</summary>
    public void SetLocation(double left, double top, double cellSize)
    {
        Tags.RemoveAll(t => t.TagType.Id is GeoTags.ModelTiePoint or GeoTags.ModelPixelScale);
        Tags.Add(new Tag(new TagType(GeoTags.ModelTiePoint, "ModelTiePoint"), new double[] { 0, 0, 0, left, top, 0 }));
        Tags.Add(new Tag(new TagType(GeoTags.ModelPixelScale, "ModelPixelScale"), new double[] { cellSize, cellSize, 0 }));
    }

    /// <summary>The layout and GeoTIFF/GDAL tags of the current directory of an open file.</summary>
    internal static TagMetadata Read(Tiff tif)
    {
        int Int(TiffTag tag) => tif.GetField(tag)?[0].ToInt() ?? 0;
        var md = new TagMetadata
        {
            ImageWidth = Int(TiffTag.IMAGEWIDTH), ImageHeight = Int(TiffTag.IMAGELENGTH),
            TileWidth = Int(TiffTag.TILEWIDTH), TileHeight = Int(TiffTag.TILELENGTH),
            BitsPerSample = Math.Max(1, Int(TiffTag.BITSPERSAMPLE)),
            SampleFormat = tif.GetField(TiffTag.SAMPLEFORMAT) is { } sf ? (SampleFormat)sf[0].ToInt() : SampleFormat.UINT,
            IsReducedResolution = (Int(TiffTag.SUBFILETYPE) & (int)FileType.REDUCEDIMAGE) != 0,
            NoData = GeoTags.Read(tif, (TiffTag)GeoTags.GdalNoData) as string,
        };
        foreach (var f in GeoTags.Fields)
            if (GeoTags.Read(tif, f.Tag) is { } values) md.Tags.Add(new Tag(new TagType((int)f.Tag, f.Name), values));
        return md;
    }
}
