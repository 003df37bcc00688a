using System.Reflection;

namespace Utility.Attributes;

public static class AttributeHelpers
{
	/// <summary>
	/// The public properties and fields of <paramref name="type"/> that carry
	/// <paramref name="attributeType"/>. When <paramref name="memberTypes"/> are given, only members
	/// whose value type is one of them, or derives from one (an enum from <see cref="Enum"/>), are kept.
	/// </summary>
	public static IEnumerable<MemberInfo> GetMembersWithAttribute(Type type, Type attributeType, bool inherit, params Type[] memberTypes)
	{
		const BindingFlags flags = BindingFlags.Public | BindingFlags.Instance | BindingFlags.Static;
		foreach (var member in type.GetMembers(flags))
		{
			Type valueType = member switch
			{
				PropertyInfo p => p.PropertyType,
				FieldInfo f => f.FieldType,
				_ => null
			};
			if (valueType == null || !member.IsDefined(attributeType, inherit))
				continue;
			if (memberTypes.Length == 0 || memberTypes.Any(t => t.IsAssignableFrom(valueType)))
				yield return member;
		}
	}
}
