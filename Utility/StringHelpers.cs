namespace Utility;

public static class StringHelpers
{
	/// <summary>
	/// A byte count as text in Bytes, KB, MB or GB, as <see cref="Files.FileHelpers.PrettyByteCount"/> writes it.
	/// </summary>
	public static string FormatBytes(long numBytes) => Files.FileHelpers.PrettyByteCount(numBytes);
}
