/*
 * Choices for how a selection request changes the current selection.
 */
namespace Geospatial.Rendering.Layers;

public enum SelectMode
{
	Append,
	Replace,
	EnsureIncluded,
	Toggle,
	Remove
}
