/*
 * Tool mode choices; only Default exists.
 */
namespace Geospatial.Rendering.Editing;
public enum ToolMode
{
	Default
}
