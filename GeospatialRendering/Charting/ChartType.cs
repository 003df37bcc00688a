/*
 * Lists the drawing kinds a series may request: point, line or polygon.
 */
namespace Geospatial.Rendering.Charting
{
	public enum ChartType
	{
		Point,
		Line,
		Polygon,
	}
}
