namespace Utility.IO;

/// <summary>
/// Callers that import Utility reach this as IO.Path; each member hands on to System.IO.Path.
/// </summary>
public static class Path
{
	public static readonly char DirectorySeparatorChar = System.IO.Path.DirectorySeparatorChar;

	public static string Combine(params string[] paths) => System.IO.Path.Combine(paths);

	public static string GetDirectoryName(string path) => System.IO.Path.GetDirectoryName(path);

	public static string GetFileName(string path) => System.IO.Path.GetFileName(path);

	public static string GetFullPath(string path) => System.IO.Path.GetFullPath(path);

	public static string GetTempFileName() => System.IO.Path.GetTempFileName();

	public static bool IsPathRooted(string path) => System.IO.Path.IsPathRooted(path);
}
