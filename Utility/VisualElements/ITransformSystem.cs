/*
 * Holds X and Y translation, scale and scale center values for visual elements, plus a ResetScale
 * call.
 */
namespace Utility.VisualElements;

public interface ITransformSystem
{
	public double TranslateX { get; set; }
	public double TranslateY { get; set; }
	public double ScaleX { get; set; }
	public double ScaleY { get; set; }
	public double ScaleCenterX { get; set; }
	public double ScaleCenterY { get; set; }
	public void ResetScale();
}
