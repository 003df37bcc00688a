/*
 * Two selection tool modes: Square and Intersect.
 */
namespace Geospatial.Rendering.Systems.Tools;
public enum SelectionMapToolMode
{
	Square,
	Intersect
}
