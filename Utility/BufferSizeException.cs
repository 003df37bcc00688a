namespace Utility;

/// <summary>
/// Thrown when a buffer given to a method does not have the length the method needs.
/// </summary>
public class BufferSizeException(string bufferName, int expectedLength)
	: ArgumentException($"Buffer '{bufferName}' must hold {expectedLength} elements.", bufferName)
{
	public int ExpectedLength { get; } = expectedLength;
}
