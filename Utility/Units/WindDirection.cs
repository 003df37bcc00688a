/*
 * Defines the single wind-direction unit on the shared unit base, with parsing, conversion and
 * listing delegated to it and one category for listing.
 */
namespace Utility.Units;

public class WindDirection : BaseUnitType
{
    public const string DefaultDataTypeName = "Wind Direction";

    #region Static

    /// <summary>
    /// Both lambdas are null and there is no other direction unit to convert to; the
    /// clockwise-from-north convention is carried only in the display name, with shorter aliases
    /// passed as variations.
    /// </summary>
    public static readonly WindDirection Bearing = new("Bearing (CW from North)", ["Bearing", "Degrees", "Deg"], null, null);

    #endregion
    #region Instance methods and fields

    private WindDirection(string name, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    { }

    public double ConvertTo(WindDirection t, double value)
    {
        return BaseConvertTo(t, value);
    }

    public static WindDirection? TryParse(string unitName)
    {
        return BaseParse<WindDirection>(unitName);
    }

    #endregion

    public static List<WindDirection> GetAvailableTypes()
    {
        return AvailableTypes.OfType<WindDirection>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return AvailableTypes.OfType<WindDirection>().Select(t => t.Name).ToList();
    }

    public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
    {
        var ret = new Dictionary<string, List<BaseUnitType>>();

        ret[DefaultDataTypeName] = [Bearing];

        return ret;
    }
}
