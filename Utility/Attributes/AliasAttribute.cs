using System.Reflection;

namespace Utility.Attributes;

/// <summary>
/// A name under which an enum member is stored. The first alias is the one written; every alias,
/// and the member's own name, is read back.
/// </summary>
[AttributeUsage(AttributeTargets.Field, AllowMultiple = true)]
public sealed class AliasAttribute(string alias) : Attribute
{
	public string Alias { get; } = alias;

	/// <summary>
	/// Each value of <paramref name="enumType"/> with the name it is stored under.
	/// </summary>
	public static Dictionary<object, string> GetSerializeMap(Type enumType)
	{
		var map = new Dictionary<object, string>();
		foreach (FieldInfo f in enumType.GetFields(BindingFlags.Public | BindingFlags.Static))
			map.TryAdd(f.GetValue(null), f.GetCustomAttributes<AliasAttribute>().FirstOrDefault()?.Alias ?? f.Name);
		return map;
	}

	/// <summary>
	/// Every stored name of <paramref name="enumType"/>, ignoring case, with its value.
	/// </summary>
	public static Dictionary<string, object> GetDeserializeMap(Type enumType)
	{
		var map = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
		foreach (FieldInfo f in enumType.GetFields(BindingFlags.Public | BindingFlags.Static))
		{
			object value = f.GetValue(null);
			foreach (AliasAttribute a in f.GetCustomAttributes<AliasAttribute>())
				map.TryAdd(a.Alias, value);
			map.TryAdd(f.Name, value);
		}
		return map;
	}
}
