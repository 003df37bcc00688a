/*
 * Defines precipitation units for rates and for accumulated depths. Each is built on an existing
 * Length unit, and each rate also uses a Time unit. Their conversion functions reuse those units'
 * own functions, so both kinds convert through metres, and rates also divide by the seconds in one
 * period.
 */
namespace Utility.Units;

/// <summary>
/// A precipitation depth per period, e.g. inches per hour; its base is metres per second.
/// </summary>
public class PeriodAveragePrecipitation : BaseUnitType
{
	public const string DefaultDataTypeName = "Precipitation Rate";

	public static readonly PeriodAveragePrecipitation InchesPerHour = new("in/hr", Length.Inches, Time.Hours, ["inches/hour", "in/h", "inch/hr", "inches per hour"]);
	public static readonly PeriodAveragePrecipitation MillimeterPerHour = new("mm/hr", Length.Millimeters, Time.Hours, ["millimeters/hour", "mm/h", "millimeters per hour"]);
	public static readonly PeriodAveragePrecipitation MillimeterPerDay = new("mm/day", Length.Millimeters, Time.Days, ["millimeters/day", "mm/d"]);

	public Length VerticalUnits { get; }
	public Time TimeUnits { get; }

	/// <summary>
	/// Rates convert through metres per second. For example, 3.6 mm/hr is 0.0036 m over 3600 s, or
	/// 0.000001 m/s. The reverse multiplies by 3600 s before converting back to millimetres.
	/// </summary>
	private PeriodAveragePrecipitation(string name, Length vertical, Time time, string[] variations)
		: base(name, variations, v => vertical.ToBase(v) / time.ToBase(1), mps => vertical.FromBase(mps * time.ToBase(1)))
	{
		VerticalUnits = vertical;
		TimeUnits = time;
	}

	public double ConvertTo(PeriodAveragePrecipitation t, double value) => BaseConvertTo(t, value);

	public static PeriodAveragePrecipitation TryParse(string units) => BaseParse<PeriodAveragePrecipitation>(units);
}

/// <summary>
/// A precipitation depth accumulated over a period; its base is metres.
/// </summary>
public class PeriodCumulativePrecipitation : BaseUnitType
{
	/// <summary>
	/// TryParseUnitType finds this constant by its name through reflection, so renaming it hides
	/// the class from that lookup.
	/// </summary>
	public const string DefaultDataTypeName = "Precipitation";

	public static readonly PeriodCumulativePrecipitation Inches = new("in", Length.Inches, ["inches", "inch"]);
	public static readonly PeriodCumulativePrecipitation Millimeters = new("mm", Length.Millimeters, ["millimeters", "millimetres"]);

	public Length VerticalUnits { get; }

	/// <summary>
	/// The Length unit's own methods become the conversion functions, so 5 mm becomes 0.005 m, just
	/// as Length.Millimeters would give.
	/// </summary>
	private PeriodCumulativePrecipitation(string name, Length vertical, string[] variations)
		: base(name, variations, vertical.ToBase, vertical.FromBase)
	{
		VerticalUnits = vertical;
	}

	public double ConvertTo(PeriodCumulativePrecipitation t, double value) => BaseConvertTo(t, value);

	public static PeriodCumulativePrecipitation TryParse(string units) => BaseParse<PeriodCumulativePrecipitation>(units);
}
