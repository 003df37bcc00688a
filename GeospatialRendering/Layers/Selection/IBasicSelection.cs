/*
 * Returns the selected vectors as a list of untyped objects.
 */
using Geospatial.Rendering.Layers.Selection;

namespace Geospatial.Rendering.Layers.Selection;
public interface IBasicSelection
{
	IList<object> GetSelectedVectors();
}
