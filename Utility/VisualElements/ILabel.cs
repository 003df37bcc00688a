namespace Utility.VisualElements;

/// <summary>
/// A visual element that can hold text.
/// Labels are expected to be given to this class by a <see cref="ILabelProvider"/>.
/// </summary>
public interface ILabel : IVisualElement
{
	public string Text { get; set; }
}
