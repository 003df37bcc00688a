namespace Utility;

/// <summary>
/// Exact unit conversion factors.
/// </summary>
public static class Constants
{
	public const double MetersPerFoot = 0.3048;
	public const double FeetPerMile = 5280.0;
	public const double MetersPerMile = MetersPerFoot * FeetPerMile;
	public const double MetersPerKilometer = 1000.0;
}
