/*
 * Frames IStreamableObject instances on a stream so the receiver can rebuild them without knowing
 * the type in advance. Each frame holds an Int32 name length, the type's assembly-qualified name
 * in ASCII, an Int32 payload length and the bytes StreamOut produced. Write and WriteAsync build
 * the frame in a MemoryStream and send it in one call. ReadAsync parses it back and creates the
 * type by reflection.
 */
using System.IO;
using System.Text;
using Utility.Files;

namespace Utility.Systems;

public static class StreamableObjectHelper
{
	public const string TargetExtension = ".stream";

	public static async Task WriteAsync(Stream stream, IStreamableObject obj)
	{
		using var ms = new MemoryStream();
		using var bw = new BinaryWriter(ms);
		var t = obj.GetType();
		var name = t.AssemblyQualifiedName;
		bw.Write(name.Length);
		bw.Write(Encoding.ASCII.GetBytes(name));
		// E.g. a 40-character name puts this placeholder at bytes 44 to 47 and dataStart at 48. If
		// StreamOut then writes 100 bytes, packetLen is 100 and is written back at byte 44.
		bw.Write(0); //Temp packet size. Overwrite with actual packet size.
		var dataStart = (int)ms.Length;
		obj.StreamOut(bw);
		var packetLen = (int)ms.Length - dataStart;
		bw.Seek(dataStart - 4, SeekOrigin.Begin);
		bw.Write(packetLen);
		// GetBuffer can be longer than the written data, so only the first Length bytes are sent.
		await stream.WriteAsync(ms.GetBuffer().AsMemory(0, (int)ms.Length));
	}

	public static void Write(Stream stream, IStreamableObject obj)
	{
		using var ms = new MemoryStream();
		using var bw = new BinaryWriter(ms);
		var t = obj.GetType();
		var name = t.AssemblyQualifiedName;
		bw.Write(name.Length);
		bw.Write(Encoding.ASCII.GetBytes(name));
		bw.Write(0); //Temp packet size. Overwrite with actual packet size.
		var dataStart = (int)ms.Length;
		obj.StreamOut(bw);
		var packetLen = (int)ms.Length - dataStart;
		bw.Seek(dataStart - 4, SeekOrigin.Begin);
		bw.Write(packetLen);
		stream.Write(ms.GetBuffer().AsMemory(0, (int)ms.Length).Span);
	}

	public static async Task<IStreamableObject> ReadAsync(Stream stream)
	{
		Memory<byte> header = new byte[sizeof(int)];
		var bytesRead = await stream.ReadAsync(header);
		// Zero bytes at a frame boundary means the stream has ended, which is reported as null
		// rather than an error.
		if (bytesRead == 0)
		{
			return null;
		}
		// A read may return fewer than four bytes; the rest of the header is filled here.
		await ReadPacket(stream, header.Slice(bytesRead));
		//Read type data.
		int len = BitConverter.ToInt32(header.Span);
		// Bounds the name length to 1 through 999 before allocating a buffer for it.
		if (len <= 0)
		{
			throw new Exception("Expected name packet with positive length.");
		}
		if (len > 999)
		{
			throw new Exception("Exceeded maximum name-packet length.");
		}
		var data = new byte[len];
		await ReadPacket(stream, data);
		var name = Encoding.ASCII.GetString(data);
		//Read obj data.
		bytesRead = await stream.ReadAsync(header);
		if (bytesRead == 0)
		{
			return null;
		}
		await ReadPacket(stream, header.Slice(bytesRead));
		len = BitConverter.ToInt32(header.Span);
		data = new byte[len];
		await ReadPacket(stream, data);
		var t = Type.GetType(name);
		// An unknown type, or one not implementing IStreamableObject, yields null only after its
		// payload has been consumed, so the stream stays positioned at the next frame.
		if (t == null || !typeof(IStreamableObject).IsAssignableFrom(t))
		{
			return null;
		}
		var o = Activator.CreateInstance(t);
		if (o == null)
		{
			return null;
		}
		if (o is IStreamableObject so)
		{
			using var ms = new MemoryStream(data, false);
			using var br = new BinaryReader(ms);
			so.StreamIn(br);
			return so;
		}
		return null;
	}

	/// <summary>
	/// Keeps reading until the buffer is full, and throws if the stream ends first.
	/// </summary>
	private static async Task ReadPacket(Stream stream, Memory<byte> buffer)
	{
		//Incoming packets on windows have a max length of 65536. Any larger and we need to ask the stream for more data.
		int bytesRead = 0;
		while (bytesRead < buffer.Length)
		{
			var count = await stream.ReadAsync(buffer.Slice(bytesRead));
			if (count == 0)
			{
				throw new Exception("Stream did not provide expected bytes.");
			}
			bytesRead += count;
		}
	}

	/// <summary>
	/// Writes one frame to a temp file named from the type name and six GUID characters, then calls
	/// LaunchExplorerAndSelect on that path.
	/// </summary>
	public static void DebugWriteToFile(IStreamableObject obj)
	{
		var filename = Path.Combine(Path.GetTempPath(), obj.GetType().Name + "_" + Guid.NewGuid().ToString().Substring(0, 6) + TargetExtension);
		using var fs = File.Create(filename);
		Write(fs, obj);
		filename.LaunchExplorerAndSelect();
	}
}
