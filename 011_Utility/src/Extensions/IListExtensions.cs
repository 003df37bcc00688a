namespace Utility.Extensions;

public static class IListExtensions
{
	public static bool IsNullOrEmpty<T>(this IEnumerable<T> items) => items switch
	{
		null => true,
		ICollection<T> c => c.Count == 0,
		IReadOnlyCollection<T> r => r.Count == 0,
		_ => !items.Any()
	};

	/// <summary>
	/// Sets every element of <paramref name="list"/> to <paramref name="value"/>.
	/// </summary>
	public static void Fill<T>(this IList<T> list, T value)
	{
		if (list is T[] arr)
		{
			Array.Fill(arr, value);
			return;
		}
		for (int i = 0; i < list.Count; i++)
			list[i] = value;
	}

	public static void AddRange<T>(this ICollection<T> collection, IEnumerable<T> items)
	{
		foreach (T item in items)
			collection.Add(item);
	}
}
