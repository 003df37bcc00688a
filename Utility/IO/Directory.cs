namespace Utility.IO;

/// <summary>
/// Callers that import Utility reach this as IO.Directory; each member hands on to System.IO.Directory.
/// </summary>
public static class Directory
{
	public static System.IO.DirectoryInfo CreateDirectory(string path) => System.IO.Directory.CreateDirectory(path);

	public static bool Exists(string path) => System.IO.Directory.Exists(path);

	public static System.IO.DirectoryInfo GetParent(string path) => System.IO.Directory.GetParent(path);
}
