/*
 * Defines the air density unit type on top of BaseUnitType, which does the parsing and conversion.
 * Its one unit is built in the static constructor, and the private constructor means no other
 * instances can be created.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units;

/// <summary>
/// Represents Mass / Volume. Don't use derived types. This is an overly flexible class 
/// that shouldn't continue to expand.
/// </summary>
public class AirDensity : BaseUnitType
{
	public static readonly AirDensity kilogramPerCubicMeter;

	static AirDensity()
	{
		kilogramPerCubicMeter = new(
			"kg/m3", ["kg/m3"],
			null, null);
	}

	private AirDensity(
		string name,
		string[] variations,
		Func<double, double>? convertToBase,
		Func<double, double>? convertFromBase)
		: base(name, variations, convertToBase, convertFromBase)
	{ }

	public static AirDensity TryParse(string unitName)
	{
		return BaseParse<AirDensity>(unitName);
	}

	public double ConvertTo(AirDensity t, double value) =>
		base.BaseConvertTo(t, value);

	public static List<AirDensity> GetAvailableTypes()
	{
		// Filters the shared AvailableTypes collection down to AirDensity instances, so units of
		// other types registered there are left out.
		return AvailableTypes.Where(t => t is AirDensity).Cast<AirDensity>().ToList();
	}

	public static List<string> GetAvailableTypeNames()
	{
		return AvailableTypes.Where(t => t is AirDensity).Cast<AirDensity>().Select(t => t.Name).ToList();
	}
	
}
