namespace Utility.Attributes;

/// <summary>
/// The label shown for an enum member.
/// </summary>
[AttributeUsage(AttributeTargets.Field)]
public sealed class EnumDisplayNameAttribute(string displayName) : Attribute
{
	public string DisplayName { get; } = displayName;
}
