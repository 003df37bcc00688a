/*
 * Defines weight units as fixed singletons on the shared unit base, scaled through grams, which
 * passes null for both lambdas, and groups them under one category for listing.
 */
namespace Utility.Units;

public class Weight : BaseUnitType
{
    public const string DefaultDataTypeName = "Weight";
    
    #region Static

    public static readonly Weight Grams = new("g", ["gram", "gram"], null, null);
    /// <summary>
    /// Kilograms and pounds scale by fixed factors: 2 kg becomes 2000 g and 1 lb becomes 453.592 g,
    /// with the second lambda dividing back.
    /// </summary>
    public static readonly Weight Kilograms = new("kg", ["kilogram", "kilo", "kilos"], kg => kg * 1000.0, g => g / 1000.0);
    public static readonly Weight Pounds = new("lb", ["lbs", "pounds", "pound"], lb => lb * 453.592, g => g / 453.592);

    #endregion

    #region Instance methods and fields

    private Weight(string name, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    { }

    public double ConvertTo(Weight t, double value)
    {
        return BaseConvertTo(t, value);
    }

    #endregion

    public static List<Weight> GetAvailableTypes()
    {
        return AvailableTypes.OfType<Weight>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return AvailableTypes.OfType<Weight>().Select(t => t.Name).ToList();
    }
    
    public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
    {
        var ret = new Dictionary<string, List<BaseUnitType>>();

        // A new dictionary is built on each call, listing grams, kilograms and pounds in that
        // order.
        ret[DefaultDataTypeName] = [Grams, Kilograms, Pounds];

        return ret;
    }
    
    public static Weight? TryParse(string units)
    {
        return BaseParse<Weight>(units);
    }
}
