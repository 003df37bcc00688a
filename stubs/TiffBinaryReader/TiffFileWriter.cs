// Replacement for an outside TIFF library that is not in the tree: writes a tiled TIFF of one image
// per TagMetadata (the base image, then its overviews) through LibTiff.NET. Tiles may come in any
// order and from any thread; they are kept in a temporary file and the TIFF is written on Dispose.
using System.IO.Compression;
using System.Runtime.InteropServices;
using BitMiracle.LibTiff.Classic;
using GeoTiffWriting;

namespace TiffBinaryReader;

public sealed class TiffFileWriter : IDisposable
{
    private readonly string _filename;
    private readonly CompressionLevel _compression;
    private readonly string _spillName = Path.GetTempFileName();
    private readonly FileStream _spill;
    private readonly Dictionary<(int Dir, int Tile), (long Offset, int Length)> _tiles = [];
    private bool _disposed;

    public TiffFileWriter(string filename, IList<TagMetadata> tags, CompressionLevel compression)
    {
        GeoTiffReading.GeoTags.Register();
        _filename = filename;
        Directories = tags.ToList();
        _compression = compression;
        _spill = new FileStream(_spillName, FileMode.Create, FileAccess.ReadWrite, FileShare.None, 1 << 16, FileOptions.DeleteOnClose);
    }

    /// <summary>One entry per image, in the order they are written.</summary>
    public IReadOnlyList<TagMetadata> Directories { get; }

    /// <summary>Stores tile tileIdx (numbered row by row) of image directory; data holds one whole tile.
    /// Writing a tile again replaces it.</summary>
    public void WriteTile<T>(int directory, int tileIdx, T[] data) where T : unmanaged
    {
        var md = Directories[directory];
        if (data.Length != md.NumberCellsPerTile) throw new ArgumentException($"A tile holds {md.NumberCellsPerTile} cells.");
        var bytes = MemoryMarshal.AsBytes(data.AsSpan());
        lock (_spill)
        {
            var offset = _spill.Seek(0, SeekOrigin.End);
            _spill.Write(bytes);
            _tiles[(directory, tileIdx)] = (offset, bytes.Length);
        }
    }

    /// <summary>Reads back a tile stored by WriteTile; false when the tile was not written yet.</summary>
    public bool TryReadTile<T>(int directory, int tileIdx, ref T[] data) where T : unmanaged
    {
        var cells = Directories[directory].NumberCellsPerTile;
        if (data == null || data.Length != cells) data = new T[cells];
        lock (_spill)
        {
            if (!_tiles.TryGetValue((directory, tileIdx), out var at)) return false;
            _spill.Position = at.Offset;
            _spill.ReadExactly(MemoryMarshal.AsBytes(data.AsSpan()));
            return true;
        }
    }

    public void Dispose()
    {
        if (_disposed) return;
        _disposed = true;
        using (_spill)
        using (var tif = Tiff.Open(_filename, "w") ?? throw new IOException($"Cannot create '{_filename}'."))
        {
            for (var d = 0; d < Directories.Count; d++)
            {
                var md = Directories[d];
                tif.SetField(TiffTag.SUBFILETYPE, md.IsReducedResolution ? FileType.REDUCEDIMAGE : 0);
                tif.SetField(TiffTag.IMAGEWIDTH, (int)md.ImageWidth);
                tif.SetField(TiffTag.IMAGELENGTH, (int)md.ImageHeight);
                tif.SetField(TiffTag.TILEWIDTH, md.TileWidth);
                tif.SetField(TiffTag.TILELENGTH, md.TileHeight);
                tif.SetField(TiffTag.BITSPERSAMPLE, md.BitsPerSample);
                tif.SetField(TiffTag.SAMPLEFORMAT, md.SampleFormat);
                tif.SetField(TiffTag.SAMPLESPERPIXEL, 1);
                tif.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
                tif.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK);
                if (_compression != CompressionLevel.NoCompression)
                {
                    tif.SetField(TiffTag.COMPRESSION, Compression.ADOBE_DEFLATE);
                    tif.SetField(TiffTag.ZIPQUALITY, _compression switch { CompressionLevel.Fastest => 1, CompressionLevel.SmallestSize => 9, _ => 6 });
                }
                if (md.NoData != null) GeoTagWriter.Write(tif, (TiffTag)GeoTiffReading.GeoTags.GdalNoData, md.NoData);
                foreach (var tag in md.Tags) GeoTagWriter.Write(tif, (TiffTag)tag.TagType.Id, tag.Values);

                var tileBytes = md.NumberCellsPerTile * (md.BitsPerSample / 8);
                var buf = new byte[tileBytes];
                for (var t = 0; t < md.TileCount; t++)
                {
                    if (_tiles.TryGetValue((d, t), out var at))
                    {
                        _spill.Position = at.Offset;
                        _spill.ReadExactly(buf);
                    }
                    else
                    {
                        for (var i = 0; i < buf.Length; i += md.FillCell.Length) md.FillCell.CopyTo(buf, i);
                    }
                    tif.WriteEncodedTile(t, buf, buf.Length);
                }
                tif.WriteDirectory();
            }
        }
    }
}
