using System.Globalization;
using System.Xml.Linq;

namespace Utility.Extensions;

public static class XElementExtensions
{
	/// <summary>
	/// The attribute's text converted to <typeparamref name="T"/>; a missing attribute gives
	/// <paramref name="defaultValue"/>, a value that does not convert throws.
	/// </summary>
	public static T GetAttribute<T>(this XElement element, XName name, T defaultValue)
	{
		var attribute = element.Attribute(name);
		if (attribute is null)
		{
			return defaultValue;
		}
		var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
		if (type.IsEnum)
		{
			return (T)Enum.Parse(type, attribute.Value, true);
		}
		return (T)Convert.ChangeType(attribute.Value, type, CultureInfo.InvariantCulture);
	}
}
