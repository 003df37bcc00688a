/*
 * Defines wind-speed units as fixed singletons on the shared unit base, each recording only its
 * Length unit, with metres per second passing null for both lambdas and feet per second scaling to
 * and from it.
 */
namespace Utility.Units;

public class WindSpeed : BaseUnitType
{
    public const string DefaultDataTypeName = "Wind Speed";
    
    #region Static

    public static readonly WindSpeed MetersPerSecond = new(
        "m/s", Length.Meters,
        ["metersPerSecond", "meters/second"],
        null, null);

    /// <summary>
    /// Adds the "fps" alias beside the spelled-out names; 10 ft/s becomes 3.048 m/s through the
    /// first lambda, and the second divides back.
    /// </summary>
    public static readonly WindSpeed FeetPerSecond = new(
        "ft/s", Length.Feet,
        ["feetPerSecond", "feet/second", "fps"],
        mps => mps * 0.3048,
        fps => fps / 0.3048);

    #endregion
    #region Instance methods and fields

    public Length LengthUnits { get; }

    private WindSpeed(string name, Length lenUnits, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    {
        LengthUnits = lenUnits;
    }

    public double ConvertTo(WindSpeed t, double value)
    {
        return BaseConvertTo(t, value);
    }

    public static List<WindSpeed> GetAvailableTypes()
    {
        return AvailableTypes.OfType<WindSpeed>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return AvailableTypes.OfType<WindSpeed>().Select(t => t.Name).ToList();
    }

    #endregion

    public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
    {
        var ret = new Dictionary<string, List<BaseUnitType>>();
        
        // A new dictionary is built on each call, with feet listed before metres under
        // DefaultDataTypeName.
        ret[DefaultDataTypeName] = [FeetPerSecond, MetersPerSecond];

        return ret;
    }
    
    public static WindSpeed? TryParse(string units)
    {
        return BaseParse<WindSpeed>(units);
    }
}
