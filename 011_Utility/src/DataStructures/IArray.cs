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

public static class ArrayWrapperExtensions
{
	public static IArray<T> Wrapped<T>(this IList<T> list) => new ArrayWrapper<T>(list);

	/// <summary>
	/// The index of <paramref name="value"/> in the sorted array, or the complement of the index it
	/// would be inserted at.
	/// </summary>
	public static int BinarySearch<T>(this IArray<T> array, T value) where T : IComparable<T> => MathHelpers.BinarySearch(array, value);
}
