/*
 * Lists the marker shapes available for drawing point features.
 */
namespace Geospatial.Rendering
{
	public enum PointSymbolType
	{
		Square,
		Circle,
		Cross,
		Diamond,
		X,
		Triangle,
	}
}
