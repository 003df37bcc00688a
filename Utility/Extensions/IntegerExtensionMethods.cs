namespace Utility.Extensions;

/// <summary>
/// Called by class name; the extension form is <see cref="NumericExtensions.Bound"/>.
/// </summary>
public static class IntegerExtensionMethods
{
	public static int Bound(int value, int lower, int upper) => NumericExtensions.Bound(value, lower, upper);
}
