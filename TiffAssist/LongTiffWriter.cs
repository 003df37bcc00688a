/*
 * Writes tiles of 64-bit integer samples: each WriteTile copies a long array, flat or
 * two-dimensional, byte for byte into a new buffer and passes it to WriteTileInternal.
 */
using System;

using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    public class LongTiffWriter : TiffWriter<long>
    {

        public LongTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<long> metadata, 
            bool deleteExistingFile = true) : base(filename, imageWidth, imageHeight, SampleFormat.INT, false, 
            metadata, "", deleteExistingFile) { return; }

        public override void WriteTile(int tileNumber, long[] data)
        {
            byte[] outData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, outData, 0, outData.Length);
            WriteTileInternal(tileNumber, outData);
        }
        public override void WriteTile(int tileNumber, long[,] data)
        {
            // Rows of the two-dimensional array are copied in row-major order, so a 256×256 tile
            // gives 524288 bytes.
            byte[] outData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, outData, 0, outData.Length);
            WriteTileInternal(tileNumber, outData);
        }
    }
}
