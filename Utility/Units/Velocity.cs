/*
 * Defines velocity units as fixed singletons on the shared unit base, each recording the Length
 * and Time units it is built from. MetersPerSecond passes null for both lambdas, and the other
 * unit scales to and from it. GetUnitDictionary groups both units under one category name.
 */
namespace Utility.Units;

public class Velocity : BaseUnitType
{
    public const string DefaultDataTypeName = "Velocity";

    #region Static

    public static readonly Velocity MetersPerSecond = new(
        "m/s", Length.Meters, Time.Seconds,
        ["metersPerSecond", "meters/second"],
        null, null);

    /// <summary>
    /// The first lambda turns feet per second into metres per second, 10 ft/s becoming 3.048 m/s;
    /// the second reverses it.
    /// </summary>
    public static readonly Velocity FeetPerSecond = new(
        "ft/s", Length.Feet, Time.Seconds,
        ["feetPerSecond", "feet/second"],
        mps => mps * 0.3048,
        fps => fps / 0.3048);

    #endregion
    #region Instance methods and fields

    public Length LengthUnits { get; }
    public Time TimeUnits { get; }

    private Velocity(string name, Length lenUnits, Time timeUnits, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    {
        LengthUnits = lenUnits;
        TimeUnits = timeUnits;
    }

    public double ConvertTo(Velocity t, double value)
    {
        return BaseConvertTo(t, value);
    }

    public static List<Velocity> GetAvailableTypes()
    {
        return AvailableTypes.OfType<Velocity>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return AvailableTypes.OfType<Velocity>().Select(t => t.Name).ToList();
    }

    #endregion

    public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
    {
        var ret = new Dictionary<string, List<BaseUnitType>>();

        // A new dictionary is built on each call, with feet listed first under
        // DefaultDataTypeName.
        ret[DefaultDataTypeName] = [FeetPerSecond, MetersPerSecond];

        return ret;
    }

    public static Velocity? TryParse(string units)
    {
        return BaseParse<Velocity>(units);
    }
}
