/*
 * Lets callers reach an editable's selected point set without knowing its concrete type.
 */
using Geospatial.Rendering.Layers;

namespace Geospatial.Rendering.Editing;

public interface IEditablePointCollection
{
	SelectedSet SelectedPoints { get; }
}
