namespace Utility.Units;

public enum DirectionConvention
{
	GoingToward,
	ComingFrom
}
