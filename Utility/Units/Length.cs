/*
 * Defines the length units as static instances that register themselves in the shared unit list
 * when the class initializes. Metres is the base: Meters has no conversion functions, so its
 * values pass through unchanged, and every other unit converts by way of metres.
 */
namespace Utility.Units;

/// <summary>
/// A length unit whose base is metres.
/// </summary>
public class Length : BaseUnitType
{
	public const string DefaultDataTypeName = "Length";

	public static readonly Length Meters = new("m", ["meters", "meter", "metres", "metre"], null, null);
	public static readonly Length Feet = new("ft", ["feet", "foot"], ft => ft * Constants.MetersPerFoot, m => m / Constants.MetersPerFoot);
	/// <summary>
	/// An inch is taken as a twelfth of a foot, so 24 in converts to the same number of metres as 2
	/// ft.
	/// </summary>
	public static readonly Length Inches = new("in", ["inches", "inch"], inch => inch * Constants.MetersPerFoot / 12.0, m => m * 12.0 / Constants.MetersPerFoot);
	public static readonly Length Millimeters = new("mm", ["millimeters", "millimeter", "millimetres", "millimetre"], mm => mm / 1000.0, m => m * 1000.0);
	public static readonly Length Kilometers = new("km", ["kilometers", "kilometer", "kilometres", "kilometre"], km => km * Constants.MetersPerKilometer, m => m / Constants.MetersPerKilometer);
	public static readonly Length Miles = new("mi", ["miles", "mile"], mi => mi * Constants.MetersPerMile, m => m / Constants.MetersPerMile);

	private Length(string name, string[] variations, Func<double, double> convertToBase, Func<double, double> convertFromBase)
		: base(name, variations, convertToBase, convertFromBase)
	{ }

	public double ConvertTo(Length t, double value) => BaseConvertTo(t, value);

	public static List<Length> GetAvailableTypes() => AvailableTypes.OfType<Length>().ToList();

	/// <summary>
	/// Only Length units are searched, so "m" gives Meters even though Time.Minutes also accepts
	/// "m".
	/// </summary>
	public static Length TryParse(string units) => BaseParse<Length>(units);
}
