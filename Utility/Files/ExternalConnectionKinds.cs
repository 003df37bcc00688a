namespace Utility.Files;

/// <summary>
/// Where an <see cref="ExternalConnection"/> looks for its target.
/// </summary>
public enum ExternalConnectionType
{
	FileSystem,
	EnvironmentVariable,
	S3
}

/// <summary>
/// What an <see cref="ExternalConnection"/> points at.
/// </summary>
public enum ExternalConnectionTarget
{
	File,
	Directory
}
