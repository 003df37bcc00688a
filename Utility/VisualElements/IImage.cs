using System.Numerics;

namespace Utility.VisualElements;

/// <summary>
/// A visual element that can hold images.
/// Images are expected to be given to the visual element by a <see cref="IBitmapProvider"/>
/// </summary>
public interface IImage : IVisualElement
{
	public IBitmap Source { get; set; }
	/// <summary>
	/// Scale and CenterPoint use Vector3, so a flat image still carries a Z component.
	/// </summary>
	public Vector3 Scale { get; set; }
	public Vector3 CenterPoint { get; set; }
}
