/*
 * Named-pipe setup helpers plus the binary format used on those pipes. An array goes out as an
 * Int32 element count followed by the raw element bytes. bool and DateTime arrays are first
 * converted to byte and long arrays, and strings are sent as ASCII byte arrays in the same form.
 * Each Read method mirrors a Write method, so reads must follow the writer's order exactly.
 */
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;

namespace Utility.Systems;

public static class Pipe
{
	/// <summary>
	/// Blocks until a client connects before returning the server.
	/// </summary>
	public static NamedPipeServerStream StartServerWaitConnection(string name)
	{
		var server = new NamedPipeServerStream(name);
		server.WaitForConnection();
		return server;
	}
	public static NamedPipeServerStream StartAsyncServerWaitConnection(string name)
	{
		var server = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
		server.WaitForConnection();
		return server;
	}

	public static NamedPipeClientStream StartClientWaitConnection(string name)
	{
		var client = new NamedPipeClientStream(name);
		client.Connect();
		return client;
	}

	public static async Task<NamedPipeClientStream> StartAsyncClientWaitConnection(string name)
	{
		var client = new NamedPipeClientStream(".", name, PipeDirection.InOut, PipeOptions.Asynchronous);
		await client.ConnectAsync();
		return client;
	}

	/// <summary>
	/// E.g. FormatArgs("Mapper", "p1") returns "-c=Mapper -n=p1".
	/// </summary>
	public static string FormatArgs(string command, string pipeName)
	{
		return "-c=" + command + " -n=" + pipeName;
	}

	public static class PipeCommands
	{
		public const string GenerateMesh = "GenerateMesh";
		public const string StartRASMapper = "Mapper";
		public const string ReadHDF5 = "ReadHDF5";
		public const string StreamGeometry = "StreamGeometry";
		public const string StreamResult = "StreamResult";
		public const string StreamResultAsync = "StreamResultAsync";
		public const string StreamHDF5Async = "StreamHDF5Async";
		public const string ImportMetRasterData = "ImportMetRasterData";
	}

	/// <summary>
	/// Reads the count, then count times the element size; e.g. a count of 3 for int reads 12 bytes
	/// and copies them into a 3-element array.
	/// </summary>
	public static T[] ReadArray<T>(this BinaryReader reader) where T : struct
	{
		// Marshal.SizeOf reports 4 bytes for bool while a bool array holds one byte per element,
		// so bools go through the byte path instead.
		if (typeof(T) == typeof(bool))
		{
			return (T[])(object)ReadArrayBool(reader);
		}
		// DateTime is not primitive, so Buffer.BlockCopy cannot copy it; the values travel as
		// ToBinary longs.
		if (typeof(T) == typeof(DateTime))
		{
			var longs = ReadArray<long>(reader);
			return longs.Select(l => DateTime.FromBinary(l)).ToArray() as T[];
		}
		var len = reader.ReadInt32();
		if (len == 0)
		{
			return new T[0];
		}
		var datSize = Marshal.SizeOf(default(T));
		var byteData = reader.ReadBytes(len * datSize);
		var res = new T[len];
		Buffer.BlockCopy(byteData, 0, res, 0, byteData.Length);
		return res;
	}

	public static bool[] ReadArrayBool(BinaryReader reader)
	{
		var byteData = ReadArray<byte>(reader);
		if (byteData == null)
		{
			return new bool[0];
		}
		var res = new bool[byteData.Length];
		for (int ii = 0; ii < res.Length; ii++)
		{
			// Any nonzero byte reads as true.
			if (byteData[ii] > 0)
			{
				res[ii] = true;
			}
			else
			{
				res[ii] = false;
			}
		}
		return res;
	}

	public static void WriteArray<T>(BinaryWriter writer, Memory<T> arr) where T : struct
	{
		WriteArray(writer, arr.ToArray());
	}
	
	public static void WriteArray<T>(this BinaryWriter writer, T[] arr) where T : struct
	{
		// A null or empty array writes only a zero count, which ReadArray turns back into an empty
		// array.
		if (arr == null || arr.Length == 0)
		{
			writer.Write(0);
			writer.Flush();
			return;
		}
		if (typeof(T) == typeof(bool))
		{
			WriteArrayBool(writer, (bool[])(object)arr);
			return;
		}
		if (typeof(T) == typeof(DateTime))
		{
			var longs = (arr as DateTime[]).Select(dt => dt.ToBinary()).ToArray();
			WriteArray<long>(writer, longs);
			return;
		}
		var len = arr.Length;
		writer.Write(len);
		var datSize = Marshal.SizeOf(default(T)); //bytes per data element
		var bytes = new byte[len * datSize];
		Buffer.BlockCopy(arr, 0, bytes, 0, bytes.Length);
		writer.Write(bytes);
		writer.Flush();
	}

	/// <summary>
	/// Flattens a 2D array in row-major order and writes only the total element count, so the
	/// dimensions are lost and ReadArray returns it as one-dimensional; e.g. a 2x3 int array writes
	/// 6, then 24 bytes.
	/// </summary>
	public static void WriteSqueezedArray<T>(BinaryWriter writer, T[,] arr) where T : struct
	{
		if (arr == null || arr.Length == 0)
		{
			writer.Write(0);
			writer.Flush();
			return;
		}
		if (typeof(T) == typeof(bool))
		{
			WriteArrayBool(writer, ((bool[,])(object)arr).Cast<bool>().ToArray());
			return;
		}
		var len = arr.Length;
		writer.Write(len);
		var datSize = Marshal.SizeOf(default(T));
		var bytes = new byte[len * datSize];
		Buffer.BlockCopy(arr, 0, bytes, 0, bytes.Length);
		writer.Write(bytes);
		writer.Flush();
	}

	public static void WriteArrayBool(BinaryWriter writer, bool[] arr)
	{
		if (arr == null)
		{
			writer.Write(0);
			writer.Flush();
			return;
		}
		var len = arr.Length;
		var byteArr = new byte[len]; //This is an array because bool isn't blittable by C++.
		for (int ii = 0; ii < len; ii++)
		{
			if (arr[ii])
			{
				byteArr[ii] = 1;
			}
		}
		WriteArray<byte>(writer, byteArr);
	}

	/// <summary>
	/// ASCIIEncoding replaces characters outside the ASCII range with '?'.
	/// </summary>
	public static void WriteString(this BinaryWriter writer, string s)
	{
		ASCIIEncoding a = new ASCIIEncoding();
		byte[] sBytes = a.GetBytes(s);
		WriteArray(writer, sBytes);
	}

	public static string ReadString(BinaryReader reader)
	{
		byte[] sBytes = ReadArray<byte>(reader);
		ASCIIEncoding a = new ASCIIEncoding();
		return a.GetString(sBytes);
	}

	/// <summary>
	/// Writes the string count, then each string as a length-prefixed byte array; an empty list
	/// writes only the zero count.
	/// </summary>
	public static void WriteStringArray(BinaryWriter writer, IList<string> arr)
	{
		var cnt = arr.Count;
		writer.Write(cnt);
		if (arr.Count == 0)
		{
			return;
		}
		ASCIIEncoding a = new ASCIIEncoding();
		for (int ii = 0; ii < arr.Count; ii++)
		{
			var s = arr[ii];
			var bytes = a.GetBytes(s);
			WriteArray(writer, bytes);
		}
	}

	public static string[] ReadStringArray(BinaryReader reader)
	{
		var cnt = reader.ReadInt32();
		if (cnt == 0)
		{
			return Array.Empty<string>();
		}
		ASCIIEncoding a = new ASCIIEncoding();
		var strs = new string[cnt];
		for (int ii = 0; ii < cnt; ii++)
		{
			var bytes = ReadArray<byte>(reader);
			strs[ii] = a.GetString(bytes);
		}
		return strs;
	}

	/// <summary>
	/// Stores an Int64 UTC file time, unlike the ToBinary longs WriteArray uses for DateTime, so a
	/// value written here must be read with ReadDate.
	/// </summary>
	public static void WriteDate(BinaryWriter bw, DateTime dt)
	{
		bw.Write(dt.ToFileTimeUtc());
	}

	public static DateTime ReadDate(BinaryReader br)
	{
		var ms = br.ReadInt64();
		return DateTime.FromFileTimeUtc(ms);
	}
}
