namespace Utility.Extensions;

public static class IEnumerableExtensions
{
	/// <summary>
	/// The index of the first element matching <paramref name="match"/>, or -1.
	/// </summary>
	public static int FirstIndexOf<T>(this IEnumerable<T> items, Func<T, bool> match)
	{
		int i = 0;
		foreach (T item in items)
		{
			if (match(item))
				return i;
			i++;
		}
		return -1;
	}

	/// <summary>
	/// The indices of the elements matching <paramref name="match"/>, in order.
	/// </summary>
	public static IEnumerable<int> WhereByIndex<T>(this IEnumerable<T> items, Func<T, bool> match)
		=> items.Select((item, i) => (item, i)).Where(p => match(p.item)).Select(p => p.i);
}
