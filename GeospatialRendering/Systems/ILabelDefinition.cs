/*
 * Label text with both a point location and a polyline location.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems;

public interface ILabelDefinition
{
	string Text { get; }
	Point PointLocation { get; }
	Memory<Point> PolylineLocation { get; }
}
