// Replacement for an outside TIFF library that is not in the tree: a tiled TIFF opened for reading,
// one TiffDirectory per image (the base image, then its overviews), read through LibTiff.NET.
using BitMiracle.LibTiff.Classic;
using Microsoft.Extensions.Logging;

namespace TiffBinaryReader;

public sealed class TiffFile : IDisposable
{
    private readonly Tiff _tif;
    internal readonly object Lock = new();

    public TiffFile(string filename, ILogger logger = null)
    {
        GeoTiffReading.GeoTags.Register();
        _tif = Tiff.Open(filename, "r") ?? throw new IOException($"Cannot open '{filename}' as a TIFF file.");
        var dirs = new List<TiffDirectory>();
        for (short i = 0; i < _tif.NumberOfDirectories(); i++)
        {
            _tif.SetDirectory(i);
            var dir = new TiffDirectory(this, i, TagMetadata.Read(_tif), _tif.IsTiled());
            if (!dir.CanReadData) logger?.LogWarning("{File} image {Index}: {Error}", filename, i, dir.ErrorStatus);
            dirs.Add(dir);
        }
        Directories = dirs;
    }

    public IReadOnlyList<TiffDirectory> Directories { get; }

    /// <summary>One tile's bytes as stored, decompressed; callers hold Lock.</summary>
    internal byte[] ReadTile(int directory, int tileIdx)
    {
        if (_tif.CurrentDirectory() != directory) _tif.SetDirectory((short)directory);
        var buf = new byte[_tif.TileSize()];
        if (_tif.ReadEncodedTile(tileIdx, buf, 0, buf.Length) < 0)
            throw new IOException($"Tile {tileIdx} of image {directory} cannot be read.");
        return buf;
    }

    public void Dispose() => _tif.Dispose();
}

public sealed class TiffDirectory
{
    internal TiffDirectory(TiffFile tiff, int index, TagMetadata metadata, bool tiled)
    {
        Tiff = tiff; DirectoryIndex = index; Metadata = metadata;
        ErrorStatus = !tiled ? "The image is not tiled."
            : metadata.BitsPerSample % 8 != 0 ? $"{metadata.BitsPerSample} bits per sample are not supported." : null;
    }

    public TiffFile Tiff { get; }
    public int DirectoryIndex { get; }
    public TagMetadata Metadata { get; }
    public bool CanReadData => ErrorStatus == null;
    /// <summary>Why the cells cannot be read, or null.</summary>
    public string ErrorStatus { get; }

    /// <summary>Reads tile tileIdx (numbered row by row) into data, which is replaced by a new array
    /// unless it already holds exactly one tile. T must have the file's cell size. Safe on threads
    /// that share the file.</summary>
    public void GetTile<T>(int tileIdx, ref T[] data) where T : unmanaged
    {
        if (!CanReadData) throw new InvalidOperationException(ErrorStatus);
        if (System.Runtime.InteropServices.Marshal.SizeOf<T>() * 8 != Metadata.BitsPerSample)
            throw new NotSupportedException($"{typeof(T).Name} cells from a file of {Metadata.BitsPerSample} bits per sample.");
        byte[] bytes;
        lock (Tiff.Lock) bytes = Tiff.ReadTile(DirectoryIndex, tileIdx);
        if (data == null || data.Length != Metadata.NumberCellsPerTile) data = new T[Metadata.NumberCellsPerTile];
        bytes.AsSpan(0, Math.Min(bytes.Length, data.Length * (Metadata.BitsPerSample / 8)))
            .CopyTo(System.Runtime.InteropServices.MemoryMarshal.AsBytes(data.AsSpan()));
    }

    /// <summary>GetTile returning a new array.</summary>
    public T[] GetTileVB<T>(int tileIdx) where T : unmanaged
    {
        T[] data = null;
        GetTile(tileIdx, ref data);
        return data;
    }
}
