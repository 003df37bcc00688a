/*
 * Stages binary output in memory and writes it to another writer as one buffer, and reads such a
 * buffer back through a private reader. A BufferedBinaryWriter sends nothing to the wrapped writer
 * until Dispose, which passes every staged byte to WriteBuffer. BufferedBinaryReader takes one
 * ReadBuffer block in its constructor, so its reads stay inside that block.
 */
using CommunityToolkit.HighPerformance;
using CommunityToolkit.HighPerformance.Buffers;
using System;
using System.Text;
using Utility.Files;

namespace Utility.Extensions
{
    public class BufferedBinaryWriter :
        IDisposable
    {
        public System.IO.BinaryWriter Writer;
        public System.IO.MemoryStream Stream;

        public BufferedBinaryWriter(System.IO.BinaryWriter bw)
        {
            _flushToThis = bw;

            Stream = new System.IO.MemoryStream();
            // leaveOpen is true, so disposing Writer leaves Stream open.
            Writer = new System.IO.BinaryWriter(Stream, System.Text.Encoding.Default, true);
        }

        public void Dispose()
        {
            var buff = new byte[Stream.Length];
            // GetBuffer returns the stream's whole backing array, which can be longer than Length,
            // so only the first Length bytes are copied.
            Buffer.BlockCopy(Stream.GetBuffer(), 0, buff, 0, buff.Length);

            _flushToThis.WriteBuffer<byte>(buff);

            Stream.Dispose();
        }

        private System.IO.BinaryWriter _flushToThis;
    }

    public class BufferedBinaryReader :
        IDisposable
    {
        public System.IO.BinaryReader Reader;

        public BufferedBinaryReader(System.IO.BinaryReader br)
        {
            // Reads the whole block at once; the wrapped reader is left positioned after it.
            var buff = br.ReadBuffer<byte>();

            Reader = new System.IO.BinaryReader(new System.IO.MemoryStream(buff));
        }

        public void Dispose()
        {
            Reader.Dispose();
        }
    }
}
