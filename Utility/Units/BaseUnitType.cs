using System.Reflection;
using System.Runtime.CompilerServices;

namespace Utility.Units;

/// <summary>
/// A unit of one kind of quantity. Each unit converts its values to and from the base unit of its
/// kind; a unit without conversion functions is the base unit. Every unit made is registered in
/// <see cref="AvailableTypes"/>.
/// </summary>
public abstract class BaseUnitType
{
	private static readonly List<BaseUnitType> _availableTypes = [];

	/// <summary>
	/// Every unit of every kind, in the order they were made.
	/// </summary>
	protected static IReadOnlyList<BaseUnitType> AvailableTypes
	{
		get { lock (_availableTypes) return _availableTypes.ToList(); }
	}

	public string Name { get; }

	/// <summary>
	/// Other spellings accepted by the parsers.
	/// </summary>
	public IReadOnlyList<string> Variations { get; }

	private readonly Func<double, double> _toBase;
	private readonly Func<double, double> _fromBase;

	protected BaseUnitType(string name, string[] variations, Func<double, double> convertToBase, Func<double, double> convertFromBase)
	{
		Name = name;
		Variations = variations ?? [];
		_toBase = convertToBase;
		_fromBase = convertFromBase;
		lock (_availableTypes)
			_availableTypes.Add(this);
	}

	public double ToBase(double value) => _toBase == null ? value : _toBase(value);

	public double FromBase(double value) => _fromBase == null ? value : _fromBase(value);

	protected double BaseConvertTo(BaseUnitType target, double value) => target.FromBase(ToBase(value));

	/// <summary>
	/// Whether <paramref name="units"/> is this unit's name or one of its variations, ignoring case
	/// and surrounding blanks.
	/// </summary>
	public bool Matches(string units)
	{
		if (units == null)
			return false;
		units = units.Trim();
		return string.Equals(Name, units, StringComparison.OrdinalIgnoreCase)
			|| Variations.Any(v => string.Equals(v, units, StringComparison.OrdinalIgnoreCase));
	}

	protected static T BaseParse<T>(string units) where T : BaseUnitType
	{
		RuntimeHelpers.RunClassConstructor(typeof(T).TypeHandle);
		return AvailableTypes.OfType<T>().FirstOrDefault(t => t.Matches(units));
	}

	/// <summary>
	/// Parses <paramref name="units"/> as a unit of the kind whose DefaultDataTypeName is
	/// <paramref name="dataTypeName"/>; null when no such kind or unit exists.
	/// </summary>
	public static BaseUnitType TryParseUnitType(string dataTypeName, string units)
	{
		foreach (Type t in typeof(BaseUnitType).Assembly.GetTypes().Where(t => t.IsSubclassOf(typeof(BaseUnitType))))
		{
			var field = t.GetField("DefaultDataTypeName", BindingFlags.Public | BindingFlags.Static);
			if (field?.GetValue(null) is not string name || !string.Equals(name, dataTypeName?.Trim(), StringComparison.OrdinalIgnoreCase))
				continue;
			RuntimeHelpers.RunClassConstructor(t.TypeHandle);
			var unit = AvailableTypes.FirstOrDefault(u => u.GetType() == t && u.Matches(units));
			if (unit != null)
				return unit;
		}
		return null;
	}

	public override string ToString() => Name;
}
