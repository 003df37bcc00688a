namespace Utility.Extensions;

public static class IListExtensions
{
	/// <summary>
	/// The index of the first element equal to <paramref name="value"/>, or -1.
	/// </summary>
	public static int IndexOf<T>(this IReadOnlyList<T> list, T value)
	{
		var cmp = EqualityComparer<T>.Default;
		for (int i = 0; i < list.Count; i++)
			if (cmp.Equals(list[i], value)) return i;
		return -1;
	}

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

	/// <summary>Adds the pair (<paramref name="item1"/>, <paramref name="item2"/>).</summary>
	public static void Add<T1, T2>(this ICollection<Tuple<T1, T2>> collection, T1 item1, T2 item2) =>
		collection.Add(Tuple.Create(item1, item2));

	/// <summary>Removes the first occurrence of each of <paramref name="items"/>.</summary>
	public static void RemoveRange<T>(this ICollection<T> collection, IEnumerable<T> items)
	{
		foreach (T item in items)
			collection.Remove(item);
	}

	/// <summary>
	/// The range that is left when the elements failing <paramref name="keep"/> are trimmed from both
	/// ends: the first kept index and the count up to the last kept one. With none kept, start is -1
	/// and count 0.
	/// </summary>
	public static void TrimIndexOf<T>(this IList<T> list, Predicate<T> keep, out int start, out int count)
	{
		start = -1;
		count = 0;
		for (int i = 0; i < list.Count; i++)
		{
			if (!keep(list[i]))
				continue;
			if (start < 0)
				start = i;
			count = i - start + 1;
		}
	}

	/// <summary>
	/// The items that <paramref name="keep"/> accepts, in order. <paramref name="map"/> gives, for each
	/// input item, its position in the result, or -1 when it was left out.
	/// </summary>
	public static List<T> Filter<T>(this IList<T> list, Func<T, bool> keep, out int[] map)
	{
		var kept = new List<T>();
		map = new int[list.Count];
		for (int i = 0; i < list.Count; i++)
		{
			if (keep(list[i]))
			{
				map[i] = kept.Count;
				kept.Add(list[i]);
			}
			else
			{
				map[i] = -1;
			}
		}
		return kept;
	}

	/// <summary>
	/// A read-only view of <paramref name="list"/> in reverse order; it follows changes to the list.
	/// </summary>
	public static IList<T> ReverseIndexing<T>(this IList<T> list) => new ReversedList<T>(list);

	private sealed class ReversedList<T>(IList<T> list) : IList<T>
	{
		public T this[int index] { get => list[list.Count - 1 - index]; set => throw new NotSupportedException(); }
		public int Count => list.Count;
		public bool IsReadOnly => true;
		public int IndexOf(T item)
		{
			int i = list.IndexOf(item);
			return i < 0 ? -1 : list.Count - 1 - i;
		}
		public bool Contains(T item) => list.Contains(item);
		public void CopyTo(T[] array, int arrayIndex)
		{
			for (int i = 0; i < Count; i++) array[arrayIndex + i] = this[i];
		}
		public IEnumerator<T> GetEnumerator()
		{
			for (int i = list.Count - 1; i >= 0; i--) yield return list[i];
		}
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
		public void Add(T item) => throw new NotSupportedException();
		public void Insert(int index, T item) => throw new NotSupportedException();
		public bool Remove(T item) => throw new NotSupportedException();
		public void RemoveAt(int index) => throw new NotSupportedException();
		public void Clear() => throw new NotSupportedException();
	}
}
