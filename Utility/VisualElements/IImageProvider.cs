/*
 * Hands out IImage elements of a given width and height, and takes them back.
 */
namespace Utility.VisualElements;

public interface IImageProvider
{
	public IImage Acquire(double width, double height);
	public void Return(IImage label);
}
