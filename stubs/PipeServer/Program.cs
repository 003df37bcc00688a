// Replacement for the server program that is not in the tree (PipeServer.exe): started by PipeClient's Client as
// "PipeServer.exe -c=<command> -n=<pipe>", it serves one client on that pipe and answers the command by
// calling the project's own code, reading and writing exactly what the client writes and reads.
using System.IO.Pipes;
using System.Text;
using Utility.Systems;

namespace PipeServer;

public static partial class Program
{
	static readonly Dictionary<string, Action<BinaryReader, BinaryWriter>> Handlers = new()
	{
		[Pipe.PipeCommands.ReadHDF5] = ReadHDF5,
	};

	static partial void AddRasMapperHandlers(Dictionary<string, Action<BinaryReader, BinaryWriter>> handlers);

	public static int Main(string[] args)
	{
		string cmd = Arg(args, "-c="), pipeName = Arg(args, "-n=");
		AddRasMapperHandlers(Handlers);
		if (cmd == null || pipeName == null || !Handlers.TryGetValue(cmd, out var handler))
		{
			Console.Error.WriteLine("Usage: PipeServer -c=<" + string.Join("|", Handlers.Keys) + "> -n=<pipe name>");
			return 1;
		}
		using NamedPipeServerStream server = Pipe.StartServerWaitConnection(pipeName);
		using var br = new BinaryReader(server, Encoding.Default, true);
		using var bw = new BinaryWriter(server, Encoding.Default, true);
		try
		{
			handler(br, bw);
			bw.Flush();
		}
		catch (EndOfStreamException)
		{
			// The client closed the pipe: the session is over.
		}
		catch (IOException)
		{
			// Broken pipe: the client went away.
		}
		return 0;
	}

	static string Arg(string[] args, string prefix) =>
		args.FirstOrDefault(a => a.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))?.Substring(prefix.Length);

	/// <summary>The file and dataset come first; then each request is (rowNumber, rowCount), answered with
	/// those rows as one float array, until a negative row number.</summary>
	static void ReadHDF5(BinaryReader br, BinaryWriter bw)
	{
		string file = Pipe.ReadString(br), dataset = Pipe.ReadString(br);
		using var h5 = new H5Assist.H5Reader(file);
		int row;
		while ((row = br.ReadInt32()) >= 0)
		{
			int count = br.ReadInt32();
			float[] data = null;
			h5.ReadRows(dataset, row, count, ref data);
			Pipe.WriteArray(bw, data);
		}
	}
}
