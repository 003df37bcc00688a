/*
 * Chooses whether the highest-priority item is drawn first or last.
 */
namespace Geospatial.Rendering
{
	public enum RenderOrder
	{
		HighestPriorityFirst,
		HighestPriorityLast,
	}
}
