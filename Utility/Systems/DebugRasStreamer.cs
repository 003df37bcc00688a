/*
 * Launches a separate executable and streams serialized objects to it over a named pipe.
 * TryFindRasExe finds the executable's path, which is cached in _rasExe once found. A Bootstrap
 * variant then creates a pipe server with a fresh GUID name, starts the process with that name in
 * a "-stream=" argument and waits for it to connect. Stream and StreamAsync bootstrap lazily on
 * first use, then hand each object to StreamableObjectHelper, which frames it on the shared
 * _stream. All state is static, so the process uses one pipe and one child at a time, unless
 * AssignStream supplies a stream first.
 */
using System.Diagnostics;
using System.IO.Pipes;
using System.Reflection;

namespace Utility.Systems;

public static class DebugRasStreamer
{
	private static string _rasExe = null;
	private static NamedPipeServerStream _stream = null;
	private static Process _proc = null;

	/// <summary>
	/// Checks three places in turn and returns the first existing path, or an empty string. An
	/// empty result is not cached, so the next bootstrap searches again.
	/// </summary>
	private static string TryFindRasExe()
	{
		var askRasLoc = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

		//the normal place to find this util is next to Ras.
		var expected = Path.Combine(askRasLoc, "Ras.Interface.WinUI.exe");
		if (File.Exists(expected))
		{
			return expected;
		}

		var entrLoc = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);
		if (askRasLoc != entrLoc)
		{
			expected = Path.Combine(entrLoc, "Ras.Interface.WinUI.exe");
			if (File.Exists(expected))
			{
				return expected;
			}
		}

		//if we are just debugging locally, and we don't bother copying RasDebug to bin, we can extrapolate dev dir.
		var outputDir = "Debug";
		// Climbs five folders from the executing assembly's folder; e.g. from
		// root\Proj\bin\x64\Debug\Target this reaches root, then the sibling project's
		// bin\x64\Debug folder.
		var alt = Path.GetFullPath(Path.Combine(askRasLoc, "..\\..\\..\\..\\..\\Ras.Interface.WinUI\\bin\\x64\\" + outputDir + "\\"));
		if (Directory.Exists(alt))
		{
			// The subfolder created most recently is taken; with no subfolders, newest stays empty
			// and the search fails.
			var dirs = Directory.GetDirectories(alt);
			
			DateTime latest = DateTime.MinValue;
			string newest = "";

			foreach (var dir in dirs)
			{
				var create = Directory.GetCreationTime(dir);
				if (create > latest)
				{
					latest = create;
					newest = dir;
				}
			}

			if (!string.IsNullOrEmpty(newest))
			{
				var newExe = Path.Combine(newest, "Ras.Interface.WinUI.exe");
				if (File.Exists(newExe))
				{
					return newExe;
				}
			}
		}

		return "";
	}

    /// <summary>
    /// Once a stream is set here, every Bootstrap variant returns true at once and Stream writes to
    /// it without launching anything.
    /// </summary>
    public static void AssignStream(NamedPipeServerStream stream)
    {
		_stream = stream;
    }

	public static bool Stream(IStreamableObject obj)
	{
		if (_stream == null)
		{
			var success = Bootstrap();
			if (!success)
			{
				return false;
			}
		}
		StreamableObjectHelper.Write(_stream, obj);
		return true;
	}

	public static async Task<bool> StreamAsync(IStreamableObject obj)
	{
		if (_stream == null)
		{
			var success = Bootstrap();
			if (!success)
			{
				return false;
			}
		}
		await StreamableObjectHelper.WriteAsync(_stream, obj);
		return true;
	}

	public static bool Bootstrap()
	{
		if (_stream != null)
		{
			return true;
		}
		if (string.IsNullOrEmpty(_rasExe))
		{
			_rasExe = TryFindRasExe();
			if (string.IsNullOrEmpty(_rasExe))
			{
				return false;
			}
		}
		var id = Guid.NewGuid().ToString();

		// Allows one client; the random GUID name keeps separate launches from sharing a pipe.
		_stream = new NamedPipeServerStream(id, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
		_proc = Process.Start(_rasExe, "-stream=" + id);
		// Blocks the calling thread until the launched process opens the pipe; if it never
		// connects, this call does not return.
		_stream.WaitForConnection();
		return true;
	}

	public static bool BootstrapImmediateWindow()
	{
		if (_stream != null)
		{
			return true;
		}
		if (string.IsNullOrEmpty(_rasExe))
		{
			_rasExe = TryFindRasExe();
			if (string.IsNullOrEmpty(_rasExe))
			{
				return false;
			}
		}
		var id = Guid.NewGuid().ToString();

		// Same steps as Bootstrap, except the pipe is opened with PipeOptions.None instead of
		// Asynchronous.
		_stream = new NamedPipeServerStream(id, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.None);
		_proc = Process.Start(_rasExe, "-stream=" + id);
		_stream.WaitForConnection();
		return true;
	}

	public static async Task<bool> BootstrapAsync()
	{
		if (_stream != null)
		{
			return true;
		}
		if (string.IsNullOrEmpty(_rasExe))
		{
			_rasExe = TryFindRasExe();
			if (string.IsNullOrEmpty(_rasExe))
			{
				return false;
			}
		}
		var id = Guid.NewGuid().ToString();

		_stream = new NamedPipeServerStream(id, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
		_proc = Process.Start(_rasExe, "-stream=" + id);
		await _stream.WaitForConnectionAsync();
		return true;
	}
}
