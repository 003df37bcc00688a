namespace Utility.IO;

/// <summary>
/// Callers that import Utility reach this as IO.FileInfo; it hands on to System.IO.FileInfo.
/// </summary>
public class FileInfo(string fileName)
{
	private readonly System.IO.FileInfo _info = new(fileName);

	public DateTime LastWriteTime => _info.LastWriteTime;
}
