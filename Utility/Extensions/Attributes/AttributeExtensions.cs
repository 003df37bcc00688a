using System.Reflection;

namespace Utility.Extensions.Attributes;

public static class AttributeExtensions
{
	/// <summary>
	/// The attribute of type <typeparamref name="TAttribute"/> on an enum value's member, or on the
	/// type of any other value; null when there is none.
	/// </summary>
	public static TAttribute GetAttribute<TAttribute>(this object value) where TAttribute : Attribute
	{
		if (value == null)
			return null;
		Type type = value.GetType();
		if (type.IsEnum)
			return type.GetField(Enum.GetName(type, value) ?? "")?.GetCustomAttribute<TAttribute>();
		return type.GetCustomAttribute<TAttribute>();
	}
}
