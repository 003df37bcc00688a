/*
 * Writes byte rasters tile by tile through the generic writer, declaring unsigned integer samples
 * and refusing any rounding setting.
 */
using BitMiracle.LibTiff.Classic;

using Geospatial.Rasters;

using static BitMiracle.LibTiff.Classic.TiffTag;

namespace TiffAssist;

public class ByteTiffWriter : TiffWriter<byte>
{
    public ByteTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<byte> metadata, bool deleteExistingFile = true)
        : base(filename, imageWidth, imageHeight, SampleFormat.UINT, false, metadata, "", deleteExistingFile)
    {
        // Byte samples take no rounding, so any setting other than None is rejected at
        // construction.
        if (metadata.Rounding != RoundTo.None) throw new ArgumentException("No rounding is supported for ByteTiffReader.");
    }

    public override void WriteTile(int tileNumber, byte[] data)
        => WriteTileInternal(tileNumber, data);

    public override void WriteTile(int tileNumber, byte[,] data)
    {
        // Buffer.BlockCopy copies the 2D array's bytes in row-major order, flattening its rows
        // into one contiguous buffer.
        var dataOut = new byte[data.Length * SizeOfT];
        Buffer.BlockCopy(data, 0, dataOut, 0, dataOut.Length);
        WriteTileInternal(tileNumber, dataOut);
    }
}
