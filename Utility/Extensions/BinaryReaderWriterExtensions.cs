/*
 * Reads and writes arrays, jagged arrays, 2-D arrays, strings and dates as length-prefixed binary
 * records on BinaryReader and BinaryWriter. Each one-dimensional record is an Int32 element count
 * followed by the elements' raw bytes, so strings, bool arrays and jagged rows all reuse
 * WriteBuffer and ReadBuffer, with an outer count ahead of string and jagged arrays. Readers
 * validate counts through ReadItemCount before allocating, and each Read method expects exactly
 * the layout its matching Write method produced.
 */
using CommunityToolkit.HighPerformance;
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;
using System.Reflection.Metadata;

namespace Utility.Extensions;

public static class BinaryReaderWriterExtensions {

    /// <summary>
    /// Each item needs at least minItemSize bytes, so a count of 3 with minItemSize 4 requires 12
    /// remaining bytes; the product is a long, so a large count cannot overflow it.
    /// </summary>
    private static int ReadItemCount(BinaryReader br, long minItemSize) {
        int itemCount = br.ReadInt32();
        if (itemCount < 0) {
            throw new InvalidDataException("Item count must not be negative.");
        }
        EnsureAvailable(br, itemCount * minItemSize);
        return itemCount;
    }

    private static void EnsureAvailable(BinaryReader br, long byteCount) {
        Stream stream = br.BaseStream;
        // Streams that cannot seek are not checked here, so a bad count on them is found only
        // while reading.
        if (stream.CanSeek && byteCount > stream.Length - stream.Position) {
            throw new EndOfStreamException();
        }
    }

    public static void WriteBuffer<T>(this BinaryWriter bw, Memory<T> mem) where T : unmanaged {
        if (mem.IsEmpty) {
            bw.Write(0);
        } else {
            // The prefix is the element count, not the byte count: a Memory<int> of 3 items writes
            // 3, then 12 bytes in memory order.
            bw.Write(mem.Length);
            var otherMem = mem.Cast<T, byte>();
            bw.Write(otherMem.Span);
        }
    }
    public static T[] ReadBuffer<T>(this BinaryReader br) where T : unmanaged {
        // bool records are read through ReadArrayBool, which maps every non-zero byte to true.
        if (typeof(T) == typeof(bool)) {
            return (T[])(Object)br.ReadArrayBool();
        }

        int itemCount = ReadItemCount(br, System.Runtime.CompilerServices.Unsafe.SizeOf<T>());
        if (itemCount == 0) {
            return [];
        } else {
            T[] itemBuf = new T[itemCount];
            Span<byte> dest = itemBuf.AsMemory().Cast<T, byte>().Span;
            br.BaseStream.ReadExactly(dest);
            return itemBuf;
        }
    }

    public static void WriteJagged<T>(this BinaryWriter bw, T[][] data) where T : unmanaged {
        int itemCount = data.Length;
        bw.Write(itemCount);
        for (int i = 0; i < itemCount; i++) {
            WriteBuffer(bw, data[i].AsMemory());
        }
    }
    public static T[][] ReadJagged<T>(this BinaryReader br) where T : unmanaged {
        // Each inner record holds at least its own 4-byte count, so that is the minimum size per
        // row.
        int itemCount = ReadItemCount(br, sizeof(int));
        if (itemCount == 0) {
            return [];
        } else {
            T[][] data = new T[itemCount][];
            for (int i = 0; i < itemCount; i++) {
                data[i] = br.ReadBuffer<T>();
            }
            return data;
        }
    }


    public static void WriteArray<T>(this BinaryWriter bw, T[,] arr) where T : unmanaged {
        // Null and empty arrays both write width 0 and height 0, so a 0x5 array also reads back as
        // 0x0.
        if (arr == null || arr.Length == 0) {
            bw.Write(0);
            bw.Write(0);
            bw.Flush();
            return;
        }

        if (typeof(T) == typeof(bool)) {
            throw new NotSupportedException();
        }

        int width = arr.GetLength(0), height = arr.GetLength(1);
        bw.Write(width);
        bw.Write(height);

        int size = System.Runtime.CompilerServices.Unsafe.SizeOf<T>();
        var byteArr = new byte[width * height * size];
        // Buffer.BlockCopy copies the cells in row-major order and accepts only arrays of
        // primitive element types; a 2x3 int array becomes 24 bytes.
        Buffer.BlockCopy(arr, 0, byteArr, 0, byteArr.Length);
        bw.Write(byteArr);
        bw.Flush();
    }

    public static void ReadBuffer<T>(this BinaryReader br, out T[,] arr) where T : unmanaged {
        if (typeof(T) == typeof(bool)) {
            throw new NotSupportedException();
        }

        int width = br.ReadInt32(), height = br.ReadInt32();
        if (width < 0 || height < 0) {
            throw new InvalidDataException("Array dimensions must not be negative.");
        }

        int size = System.Runtime.CompilerServices.Unsafe.SizeOf<T>();
        long cellCount = (long)width * height;
        // The byte total must fit in an int for ReadBytes and BlockCopy: with int cells, 50000 x
        // 50000 is 2.5 billion cells, above int.MaxValue / 4, and is rejected.
        if (cellCount > int.MaxValue / size) {
            throw new InvalidDataException("Array is too large.");
        }
        EnsureAvailable(br, cellCount * size);

        // A header with one zero dimension, such as 0 x 5, yields an empty array of that shape.
        arr = new T[width, height];

        if (width == 0 || height == 0) {
            return;
        }
        var byteArr = br.ReadBytes(width * height * size);

        Buffer.BlockCopy(byteArr, 0, arr, 0, byteArr.Length);
    }

    /// <summary>
    /// Null writes count 0 like an empty array; each element becomes one byte, 1 or 0, so [true,
    /// false] writes 2, then bytes 1 and 0.
    /// </summary>
    public static void WriteArrayBool(this BinaryWriter bw, bool[] arr) {
        if (arr == null) {
            bw.Write(0);
            bw.Flush();
            return;
        } else {
            int width = arr.Length;

            byte[] byteArr = new byte[width];
            for (int i = 0; i < width; i++) {
                if (arr[i] == true) {
                    byteArr[i] = (byte)1;
                }
            }

            WriteBuffer<byte>(bw, byteArr);
        }
    }

    public static bool[] ReadArrayBool(this BinaryReader br) {
        var byteArr = br.ReadBuffer<byte>();
        if (byteArr == null) {
            return [];
        }

        var arr = new bool[byteArr.Length];
        for (int i = 0; i < arr.Length; i++) {
            if (byteArr[i] > 0) {
                arr[i] = true;
            } else {
                arr[i] = false;
            }
        }

        return arr;
    }

    /// <summary>
    /// A null array writes count 0 and reads back as an empty array; each string is its own
    /// length-prefixed record.
    /// </summary>
    public static void WriteArrayString(this BinaryWriter bw, string[] arr) {
        if (arr == null) {
            bw.Write(0);
            bw.Flush();
            return;
        } else {
            // amount of elements
            int itemCount = arr.Length;
            bw.Write(itemCount);
            for (int i = 0; i < itemCount; i++) {
                WriteStringA(bw, arr[i]);
            }
        }
    }

    public static string[] ReadArrayString(this BinaryReader br) {

        // amount of elements
        int itemCount = ReadItemCount(br, sizeof(int));
        if (itemCount == 0) {
            return [];
        } else {
            string[] arr = new string[itemCount];
            for (int i = 0; i < itemCount; i++) {
                arr[i] = br.ReadStringA();
            }

            return arr;
        }

    }

    /// <summary>
    /// Text is encoded as ASCII, where characters outside that range become '?', and null is
    /// written as empty, so it reads back as "".
    /// </summary>
    public static void WriteStringA(this BinaryWriter bw, string s) {
        var enc = new ASCIIEncoding();
        byte[] bytes;
        if (s == null) {
            bytes = [];
        } else {
            bytes = enc.GetBytes(s);
        }

        bw.WriteBuffer<byte>(bytes);

    }
    public static string ReadStringA(this BinaryReader br) {
        var chars = br.ReadBuffer<byte>();

        var enc = new ASCIIEncoding();
        return enc.GetString(chars);
    }
    /// <summary>
    /// Reads the same layout as ReadStringA straight from the base stream: a 4-byte length, then
    /// that many ASCII bytes.
    /// </summary>
    public static async Task<string> ReadStringAsync(this BinaryReader br) {
        byte[] filenameBuf = new byte[1024];
        var enc = new ASCIIEncoding();

        int likeFive;

        int? bytesRead = await br.BaseStream.ReadAtLeastAsync(filenameBuf.AsMemory(0, 4), 4, false);
        likeFive = bytesRead.Value;

        if (likeFive != 4) {
            throw new Exception();
        }

        int strLen = BitConverter.ToInt32(filenameBuf, 0);
        // The 1024-byte buffer is replaced when the length is larger, e.g. a length of 2000
        // allocates 2000 bytes.
        if (strLen > filenameBuf.Length) {
            filenameBuf = new byte[strLen];
        }

        int minusOne;
        // Clamping makes a negative length read nothing; the check below then throws for it, or
        // for a stream that ended before strLen bytes arrived.
        int wanted = Math.Clamp(strLen, 0, filenameBuf.Length);
        bytesRead = await br.BaseStream.ReadAtLeastAsync(filenameBuf.AsMemory(0, wanted), wanted, false);
        minusOne = bytesRead.Value;

        if (strLen < 0 || strLen > minusOne) {
            throw new InvalidDataException();
        }

        return enc.GetString(filenameBuf, 0, strLen);
    }

    public static void Write(this BinaryWriter bw, DateTime dt) {
        // ToString uses the current culture's general format, which has no fractions of a second,
        // so ReadDate must parse under the same culture and gets whole seconds back.
        bw.WriteStringA(dt.ToString());
    }

    public static DateTime ReadDate(this BinaryReader br) {
        return DateTime.Parse(br.ReadStringA());
    }
}
