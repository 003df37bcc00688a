namespace Utility.Units;

public enum DirectionConvention
{
	GoingToward,
	ComingFrom,
	// Names the callers use. Bearings clockwise from north toward where the flow goes:
	FromNorth = GoingToward,
	FromNorthCW = GoingToward,
	Oceanographic = GoingToward,
	// Angles counterclockwise from east:
	MathPos,
	AsTrigonometric = MathPos
}
