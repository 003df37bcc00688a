/*
 * Opens an integer TIFF of 8, 16 or 32 bits per sample and hands out its tiles widened to int,
 * choosing one typed reader at construction. One of the three reader fields is set; the 8- and
 * 16-bit paths read into a per-thread scratch tile and copy it into the caller's int memory, while
 * the 32-bit path reads straight into that memory. Tiles must be square, so one size describes
 * both sides, and Dispose closes whichever reader was opened.
 */
using BitMiracle.LibTiff.Classic;

namespace TiffAssist;

public class ConvertToIntegerTiffReader : IDisposable
{
    private readonly ByteTiffReader? _btr;
    private readonly TiffReader<short>? _str;
    private readonly IntTiffReader? _itr;

    /// <summary>
    /// Thread-local scratch tiles let concurrent callers of GetTileFillOOB each fill their own
    /// buffer; the 32-bit path needs none.
    /// </summary>
    private readonly ThreadLocal<byte[]>? _byteBuf;
    private readonly ThreadLocal<short[]>? _shortBuf;

    private readonly int _tileSize;
    public int TileSize => _tileSize;

    public ConvertToIntegerTiffReader(string filename)
    {
        if (!File.Exists(filename)) throw new FileNotFoundException(filename);

        // This temporary reader only supplies the tile dimensions and is disposed when the
        // constructor ends.
        using var tif = new TiffReaderBase(filename);
        var format = TiffBase.GetFormat(filename);
        if (format != SampleFormat.INT && format != SampleFormat.UINT)
            throw new NotImplementedException("File needs to be an integer type (byte/short/int/long) at the moment.");

        _tileSize = tif.GetTileHeight();
        var width = tif.GetTileWidth();
        // A non-square tile is rejected because every buffer in this class is sized as TileSize ×
        // TileSize.
        if (_tileSize != width) throw new Exception("Malformed tiff, TileWidth != TileHeight");

        var bitsPerSample = TiffBase.BitsPerSample(filename);
        if (bitsPerSample == 8)
        {
            _btr = new ByteTiffReader(filename);
            _byteBuf = new ThreadLocal<byte[]>(() => new byte[_tileSize * _tileSize]);
        }
        else if (bitsPerSample == 16)
        {
            _str = new TiffReader<short>(filename);
            _shortBuf = new ThreadLocal<short[]>(() => new short[_tileSize * _tileSize]);
        }
        else if (bitsPerSample == 32)
        {
            _itr = new IntTiffReader(filename);
        }
        else throw new NotSupportedException();
    }

    public static bool CanRead(string filename)
    {
        if (!File.Exists(filename)) return false;
        // Any exception while opening or inspecting the file makes the catch below return false
        // instead of propagating.
        try
        {
            using var tiff = new TiffReaderBase(filename);
            var format = tiff.GetFormat();
            if (format != SampleFormat.INT && format != SampleFormat.UINT) return false;
            return tiff.BitsPerSample() switch
            {
                8 => true,
                16 => true,
                32 => true,
                _ => false,
            };
        }
        catch
        {
            return false;
        }
    }

    public TiffReaderBase GetReader()
    {
        if (_btr != null) return _btr;
        if (_str != null) return _str;
        if (_itr != null) return _itr;
        else throw new NotSupportedException();
    }

    /// <summary>
    /// The byte result is cast to int? so the chain has one type; if no reader was opened the
    /// result is 0.
    /// </summary>
    public int GetNoData()
    => (int?)_btr?.GetNoData() ?? _str?.GetNoData() ?? _itr?.GetNoData() ?? 0;
    

    public void GetTileFillOOB(int DirectoryNumber, int TileNumber, int fillValue, Memory<int> arr)
    {
        // The target must hold exactly one tile, for example 65,536 ints when TileSize is 256.
        if (arr.Length != _tileSize * _tileSize) throw new ArgumentException();
        if (_btr != null)
        {
            var byteArr = _byteBuf!.Value!;
            _btr.GetTileFillOOB(DirectoryNumber, TileNumber, (byte)fillValue, byteArr);
            var span = arr.Span;
            for (int i = 0; i < byteArr.Length; i++) span[i] = (int)(byteArr[i]);
        }
        else if (_str != null)
        {
            var shortArr = _shortBuf!.Value!;
            _str.GetTileFillOOB(DirectoryNumber, TileNumber, (short)fillValue, shortArr);
            var span = arr.Span;
            for (int i = 0; i < shortArr.Length; i++) span[i] = shortArr[i];
        }
        else if (_itr != null)
        {
            _itr.GetTileFillOOB(DirectoryNumber, TileNumber, fillValue, arr);
        }
        else throw new NotSupportedException();

    }

    /// <summary>
    /// As above, into arr, which is replaced by a new array unless it holds exactly one full tile.
    /// </summary>
    public void GetTileFillOOB(int DirectoryNumber, int TileNumber, int fillValue, ref int[] arr)
    {
        // A null arr makes arr?.Length null, which never equals the tile size, so a new array is
        // allocated; a correctly sized array is reused.
        if (arr?.Length != _tileSize * _tileSize) arr = new int[_tileSize * _tileSize];
        GetTileFillOOB(DirectoryNumber, TileNumber, fillValue, arr.AsMemory());
    }

    public void Dispose()
    {
        _btr?.Dispose();
        _str?.Dispose();
        _itr?.Dispose();
    }
}
