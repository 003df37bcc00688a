/*
 * Lists ways to fill a triangulated surface: none, constant, Z, M or custom.
 */
namespace Geospatial.Rendering
{
	public enum TinSurfaceFillMode
	{
		None,
		Constant,
		RenderZ,
		RenderM,
		RenderCustomZM,
	}
}
