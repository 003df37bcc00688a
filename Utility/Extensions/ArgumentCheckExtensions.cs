namespace Utility.PushPull.Extensions;

public static class ArgumentCheckExtensions
{
	/// <summary>
	/// Throws when the value of the argument named <paramref name="paramName"/> is null, empty or white space.
	/// </summary>
	public static void ArgumentCheckNullOrWhiteSpace(this string value, string paramName) =>
		ArgumentException.ThrowIfNullOrWhiteSpace(value, paramName);
}
