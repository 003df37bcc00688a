/*
 * Defines the air pressure unit type and its four units on top of BaseUnitType, which parses names
 * and converts between units. Pascals is registered without conversion functions. Each other unit
 * supplies one function that scales a value into pascals and one that scales it back.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace Utility.Units;

/// <summary>
/// Represents Force / Area. Don't use derived types. This is an overly flexible class 
/// that shouldn't continue to expand.
/// </summary>
public class AirPressure : BaseUnitType
{
	public static readonly AirPressure Pascals;
	public static readonly AirPressure KiloPascals;
	public static readonly AirPressure MillimeterMercury;
	public static readonly AirPressure MilliBars;

	static AirPressure()
	{
		Pascals = new(
			"Pa", ["Pa", "Pascal"],
			null, null);

		KiloPascals = new(
			"kPa", ["kPa", "kPascal"],
			(Pa) => { return Pa * 1000; },
			(kPa) => { return kPa / 1000; });

		// Example: 760 mmHg times 133.322 gives about 101325 Pa, and 101325 Pa times 0.00750062
		// gives about 760 mmHg back.
		MillimeterMercury = new(
			"mmHg", ["mm Hg", "mmHg"],
			(mb) => { return mb * 133.322; },
			(Pa) => { return Pa * 0.00750062; });

		MilliBars = new(
			"mb", ["mb", "millibar"],
			(mb) => { return mb * 100; },
			(Pa) => { return Pa * 0.01; });
	}

	public static AirPressure TryParse(string unitName)
	{
		return BaseParse<AirPressure>(unitName);
	}
	

	private AirPressure(
		string name,
		string[] variations,
		Func<double, double>? convertToBase,
		Func<double, double>? convertFromBase)
		: base(name, variations, convertToBase, convertFromBase)
	{ }

	public double ConvertTo(AirPressure targetUnits, double sourceValue) =>
		base.BaseConvertTo(targetUnits, sourceValue);

	public static List<AirPressure> GetAvailableTypes()
	{
		return AvailableTypes.Where(t => t is AirPressure).Cast<AirPressure>().ToList();
	}

	public static List<string> GetAvailableTypeNames()
	{
		// Reuses GetAvailableTypes, so the names come back in the same order as the AirPressure
		// units in AvailableTypes.
		return GetAvailableTypes().Select(t => t.Name).ToList();
	}
}
