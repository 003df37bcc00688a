namespace Utility.Files;

/// <summary>
/// Makes a directory the current one until disposed, then restores the previous one.
/// </summary>
public sealed class SetCurrentDirectory : IDisposable
{
	private readonly string _previous = Directory.GetCurrentDirectory();

	public SetCurrentDirectory(string directory)
	{
		if (!string.IsNullOrEmpty(directory))
			Directory.SetCurrentDirectory(directory);
	}

	public void Dispose() => Directory.SetCurrentDirectory(_previous);
}
