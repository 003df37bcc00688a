/*
 * Defines volume units as fixed singletons whose lambdas scale to and from cubic feet, which
 * passes null for both, and exposes parsing, conversion and listing through the shared unit base.
 */
namespace Utility.Units;

public class Volume : BaseUnitType
{
    public static readonly Volume CubicFeet = new("ft^3", ["ft3", "cu-ft", "cu ft", "cubic feet"], null, null);
    /// <summary>
    /// An acre-foot counts as 43,560 cubic feet and a cubic meter as 35.3147, so 2 m^3 becomes
    /// 70.6294 ft^3.
    /// </summary>
    public static readonly Volume AcreFeet = new("acrefeet", ["acre-ft", "acre ft", "acre-feet", "acre feet"], acreFeet => acreFeet * 43560.0, cuFeet => cuFeet / 43560.0);
    public static readonly Volume CubicMeters = new("m^3", ["m3", "cu-m", "cubic meter", "cubic meters"], cuMeters => cuMeters * 35.3147, cuFeet => cuFeet / 35.3147);

    public static Volume? TryParse(string unitName)
    {
        return BaseParse<Volume>(unitName);
    }

    private Volume(string name, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    { }

    public double ConvertTo(Volume targetUnits, double sourceValue)
    {
        return BaseConvertTo(targetUnits, sourceValue);
    }

    public static List<Volume> GetAvailableTypes()
    {
        return AvailableTypes.OfType<Volume>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return GetAvailableTypes().Select(t => t.Name).ToList();
    }
}
