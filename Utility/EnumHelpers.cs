namespace Utility;

public static class EnumHelpers
{
	/// <summary>
	/// The values of <typeparamref name="T"/>, in the order of their underlying values.
	/// </summary>
	public static IEnumerable<T> Enumerate<T>() where T : struct, Enum => Enum.GetValues<T>();
}
