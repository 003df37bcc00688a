namespace Utility.Files;

/// <summary>
/// What a check of a file path found.
/// </summary>
public enum FileState
{
	Exists,
	FileNotFound,
	PathTooLong,
	DriveLetterNotFound,
	UnknownError
}
