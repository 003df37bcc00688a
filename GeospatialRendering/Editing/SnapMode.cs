/*
 * Lists snapping outcomes, from no snap to a failed line intersection.
 */
namespace Geospatial.Rendering.Editing;
public enum SnapMode
{
	NoSnap,
	ToLine,
	ToLinePoint,
	LineIntersection,
	FailedLineIntersection
}
