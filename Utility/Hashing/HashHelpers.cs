namespace Utility;

public static class HashHelpers
{
	/// <summary>
	/// The distinct values of <paramref name="values"/>.
	/// </summary>
	public static HashSet<T> ComputeHashSet<T>(IEnumerable<T> values) => [.. values];
}
