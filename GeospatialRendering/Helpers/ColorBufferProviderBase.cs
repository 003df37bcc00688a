using System.Buffers;
using Utility.Memory;

namespace Geospatial.Rendering.Helpers;

/// <summary>
/// Utility class created to facilitate the Rasterizing a GIS image by providing an ARGB cache and helper function to Convert a single color into an ARGB backing.
/// </summary>
public abstract class ColorBufferProviderBase
{
	/// <summary>
	/// Allow us to expose a scoped interface to tell the memory-pool that when we're done with the memory we should dispose and return it.
	/// </summary>
	private IMemoryOwner<int> _clrBufferOwner;

	/// <summary>
	/// The buffer containing the size of the rasterization.
	/// </summary>
	private Memory<int> _clrBuffer;

	/// <summary>
	/// Whether we've already loaded the color buffer into the <see cref="_clrBuffer"/>.
	/// </summary>
	private bool _loadedColorBuffer;

	/// <summary>
	/// How large the color buffer must be.  Each pixel in the buffer takes up one integer (32-bit) in the ARGB Buffer.
	/// </summary>
	/// <rmkas>
	/// <para>
	/// Different buffers may have different needs for the size of the ARGB buffer (i.e. when the image is a tile vs a render).
	/// Thus, the implementation of this abstract class will dictate the size, and maintain scope control by setting it here.
	/// </para>
	/// </rmkas>
	protected abstract int ColorBufferSize { get; }

	/// <summary>
	/// The backing array for the of color values of the backing image, used to expose a scoped control of the owning <see cref="IMemoryOwner{T}"/> which can return the backing array to the shared memory block.
	/// Protected so that we can control when the memory is rented and returned to the pool.
	/// </summary>
	protected IMemoryOwner<int> ColorBufferOwner => TryCheckLoadColorBufferOwner();
	
	/// <summary>
	/// Get the color buffer with given buffer size as a backing array of color ARGB values for the image to be rendered.
	/// </summary>
	public Memory<int> ColorBufferARGB => TryCheckLoadColorBuffer();

	/// <summary>
	/// Signals that we will be renting the ARGB buffer from the shared memory pool.
	/// </summary>
	public ColorBufferProviderBase()
	{
	}
	
	/// <summary>
	/// Signals that we will using a loaned ARGB shared memory pool -- that is not to be disposed upon exit.
	/// </summary>
	public ColorBufferProviderBase(Memory<int> loanedColorBuffer)
	{
		// _clrBufferOwner stays null for a loaned buffer, so RentColorBuffer never rents and
		// DisposeColorBuffer returns nothing to the pool.
		_clrBuffer = loanedColorBuffer;
		_loadedColorBuffer = true;
	}

	/// <summary>
	/// Should be called by an implementing class in their dispose manner.
	/// </summary>
	protected void DisposeColorBuffer()
	{
		ColorBufferOwner?.Dispose();
		// Assigning null to Memory<int> yields empty memory, so stale reads see length 0 rather
		// than the returned block.
		_clrBuffer = null;
		// With the flag cleared, the next ColorBufferARGB access rents a new pooled buffer, even
		// on a provider that started with a loaned one.
		_loadedColorBuffer = false;
	}

	/// <summary>
	/// ColorBufferSize is read on first access, not at construction, so a derived class can compute
	/// it from its own fields.
	/// </summary>
	private Memory<int> TryCheckLoadColorBuffer()
	{
		RentColorBuffer();
		return _clrBuffer;
	}
	private IMemoryOwner<int> TryCheckLoadColorBufferOwner()
	{
		RentColorBuffer();
		return _clrBufferOwner;
	}

	private void RentColorBuffer()
	{
		if (_loadedColorBuffer)
			return;

		_loadedColorBuffer = true;

		//Start renting at least the amount required, then slice it down to the exact size we need.
		_clrBufferOwner = SharedMemoryPool<int>.Rent(ColorBufferSize);
		// The pool may return a larger block; a 256×256 tile asks for 65,536 ints and may get
		// more, so the slice keeps exactly 65,536.
		_clrBuffer = _clrBufferOwner.Memory.Slice(0, ColorBufferSize);
	}
}
