using System.Numerics;
using CommunityToolkit.HighPerformance;

namespace Utility.VisualElements;

/// <summary>
/// Essentially a wrapper for an image in a platform specific way.
/// It's okay to include details of the underlying type in the surface (e.g. to allow the provider to do its job correctly)
/// </summary>
public interface IBitmap
{
	public bool HasData { get; set; }
	public void RenderColorBufferToBitmap(Memory<int> colorBuffer);

	/// <summary>
	/// Default body, so implementers only supply the Memory&lt;int&gt; overload and this one routes
	/// to it.
	/// </summary>
	public void RenderColorBufferToBitmap(byte[] colorBuffer)
	{
		// The byte array is reinterpreted in place as ints, so one int per four bytes; a 10-byte
		// array yields 2 ints and the last 2 bytes are dropped.
		RenderColorBufferToBitmap(colorBuffer.AsMemory().Cast<byte, int>());
	}

	public void GetUnmanagedPointer(Action<nint> action);
}
