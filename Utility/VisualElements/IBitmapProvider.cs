namespace Utility.VisualElements;

/// <summary>
/// Handles acquisition and relinquishing of bitmaps for showing in <see cref="IImage"/>s
/// </summary>
public interface IBitmapProvider
{
	/// <summary>
	/// Acquired bitmaps should go back through Return for reuse rather than being dropped.
	/// </summary>
	public IBitmap Acquire(int width, int height);

	/// <summary>
	/// Return a bitmap for reuse. This method may or may not be able to release the resources being held by the bitmap.
	/// </summary>
	public void Return(IBitmap bmp);
}
