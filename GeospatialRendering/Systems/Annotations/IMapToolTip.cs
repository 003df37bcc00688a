/*
 * A visual element that is given layer tool tips to show.
 */
using Utility.VisualElements;

namespace Geospatial.Rendering.Systems.Annotations;
public interface IMapToolTip : IVisualElement
{
	void SetToolTips(IEnumerable<LayerToolTip> toolTips);
}
