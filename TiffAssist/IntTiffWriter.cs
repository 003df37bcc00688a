/*
 * Writes tiles of 32-bit integer samples by copying each int array, flat or two-dimensional, byte
 * for byte into a new buffer and handing it to the base writer's WriteTileInternal.
 */
using System;

using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    public class IntTiffWriter : TiffWriter<int>
    {
        public IntTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<int> metadata, bool deleteExistingFile = true)
            : base(filename, imageWidth, imageHeight, SampleFormat.INT, false, metadata, "", deleteExistingFile) 
        {    
            return;
        }

        public override void WriteTile(int tileNumber, int[] data)
        {
            byte[] outData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, outData, 0, outData.Length);
            WriteTileInternal(tileNumber, outData);
        }
        public override void WriteTile(int tileNumber, int[,] data)
        {
            // A two-dimensional array is copied in row-major order, so a 256×256 tile has Length
            // 65536 and gives 262144 bytes.
            byte[] outData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, outData, 0, outData.Length);
            WriteTileInternal(tileNumber, outData);
        }
    }
}
