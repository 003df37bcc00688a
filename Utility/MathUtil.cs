namespace Utility.Mathematics;

/// <summary>
/// Angle conversion factors.
/// </summary>
public static class MathUtil
{
	/// <summary>Multiplies degrees into radians.</summary>
	public const double DegToRad = Math.PI / 180.0;
}
