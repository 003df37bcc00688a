namespace Utility.VisualElements;

public interface IVisualElement
{
	// Note: I hate that this property exists but I don't know how to write very generic code without it.
	public object Element { get; }
	public double ActualWidth { get; }
	public double ActualHeight { get; }
	/// <summary>
	/// Offsets position the element on its canvas from the left and top edges.
	/// </summary>
	public void SetCanvasOffsets(double left, double top);
	public void SetVisibility(bool vis);
}
