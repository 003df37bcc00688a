using System.Collections;

namespace Utility.DataStructures;

/// <summary>
/// An indexable, writable, fixed-view sequence, such as a wrapper over a list.
/// </summary>
public interface IArray<T> : IReadOnlyList<T>
{
	new T this[int index] { get; set; }

	T First();
	T Last();
	List<T> ToList();

	/// <summary>
	/// The list the values are stored in.
	/// </summary>
	IList<T> BackingBuffer { get; }
}

/// <summary>
/// An <see cref="IArray{T}"/> over a list; reads and writes go to the list.
/// </summary>
public class ArrayWrapper<T>(IList<T> list) : IArray<T>
{
	public T this[int index] { get => list[index]; set => list[index] = value; }
	public int Count => list.Count;
	public T First() => list[0];
	public T Last() => list[list.Count - 1];
	public List<T> ToList() => [.. list];
	public IList<T> BackingBuffer => list;
	public IEnumerator<T> GetEnumerator() => list.GetEnumerator();
	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

/// <summary>
/// A read-only <see cref="IArray{T}"/> whose every element is <c>value()</c> and whose length is
/// <c>count()</c>, both read on each access.
/// </summary>
public class FuncArrayWrapper<T>(Func<T> value, Func<int> count) : IArray<T>
{
	public T this[int index]
	{
		get => (uint)index < (uint)count() ? value() : throw new ArgumentOutOfRangeException(nameof(index));
		set => throw new NotSupportedException("The values of a function wrapper cannot be set.");
	}
	public int Count => count();
	public T First() => this[0];
	public T Last() => this[Count - 1];
	public List<T> ToList() => [.. this];
	public IList<T> BackingBuffer => ToList();
	public IEnumerator<T> GetEnumerator()
	{
		int n = count();
		for (int i = 0; i < n; i++)
			yield return value();
	}
	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

/// <summary>
/// An <see cref="IArray{T}"/> over a two-dimensional array, read row by row: index i is
/// element [i / columns, i % columns]. Reads and writes go to the array, and, as with an array,
/// its length cannot change.
/// </summary>
public class Array2DWrapper<T>(T[,] array) : IArray<T>, IList<T>
{
	private readonly int _columns = array.GetLength(1);
	public T this[int index]
	{
		get => array[index / _columns, index % _columns];
		set => array[index / _columns, index % _columns] = value;
	}
	public int Count => array.Length;
	public bool IsReadOnly => false;
	public T First() => this[0];
	public T Last() => this[Count - 1];
	public List<T> ToList() => [.. this];
	public IList<T> BackingBuffer => this;
	public int IndexOf(T item)
	{
		int i = 0;
		foreach (T v in array)
		{
			if (EqualityComparer<T>.Default.Equals(v, item)) return i;
			i++;
		}
		return -1;
	}
	public bool Contains(T item) => IndexOf(item) >= 0;
	public void CopyTo(T[] dest, int arrayIndex)
	{
		foreach (T v in array) dest[arrayIndex++] = v;
	}
	public void Insert(int index, T item) => throw new NotSupportedException();
	public void RemoveAt(int index) => throw new NotSupportedException();
	public void Add(T item) => throw new NotSupportedException();
	public void Clear() => throw new NotSupportedException();
	public bool Remove(T item) => throw new NotSupportedException();
	public IEnumerator<T> GetEnumerator()
	{
		foreach (T v in array) yield return v;
	}
	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}

public static class ArrayWrapperExtensions
{
	public static IArray<T> Wrapped<T>(this IList<T> list) => new ArrayWrapper<T>(list);

	public static IArray<T> Wrapped<T>(this T[,] array) => new Array2DWrapper<T>(array);

	/// <summary>
	/// The index of <paramref name="value"/> in the sorted array, or the complement of the index it
	/// would be inserted at.
	/// </summary>
	public static int BinarySearch<T>(this IArray<T> array, T value) where T : IComparable<T> => MathHelpers.BinarySearch(array, value);
}
