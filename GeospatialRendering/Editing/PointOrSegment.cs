/*
 * Distinguishes between a point and a segment.
 */
namespace Geospatial.Rendering.Editing;
public enum PointOrSegment
{
	Point,
	Segment
}
