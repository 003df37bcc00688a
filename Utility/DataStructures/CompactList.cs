/*
 * Keeps at most one item in a field and switches to a List, which it then keeps for good, on the
 * second Add or on any Insert. The fields give three states: no list and count 0 is empty; no list
 * and count 1 holds _single; a non-null list holds every item while _count stays 0. Each member
 * checks for the list first.
 */
using System.Collections;

namespace Utility.DataStructures;

/// <summary>
/// A list that holds a single item without allocating a backing list; a second item moves the
/// items into a <see cref="List{T}"/>.
/// </summary>
public class CompactList<T> : IList<T>, IReadOnlyList<T>
{
	private T _single;
	private List<T> _list;
	private int _count;

	public CompactList() { }

	/// <summary>
	/// A list holding the one item <paramref name="item"/>.
	/// </summary>
	public CompactList(T item)
	{
		_single = item;
		_count = 1;
	}

	public CompactList(CompactList<T> items)
	{
		foreach (T item in items)
			Add(item);
	}

	public int Count => _list?.Count ?? _count;

	public bool IsReadOnly => false;

	public T this[int index]
	{
		get
		{
			if (_list != null)
				return _list[index];
			// The unsigned cast turns a negative index into a large value, so one comparison
			// rejects both negative indices and indices at or past the count.
			if ((uint)index >= (uint)_count)
				throw new ArgumentOutOfRangeException(nameof(index));
			return _single;
		}
		set
		{
			if (_list != null)
				_list[index] = value;
			else if ((uint)index >= (uint)_count)
				throw new ArgumentOutOfRangeException(nameof(index));
			else
				_single = value;
		}
	}

	private List<T> Expand()
	{
		if (_list == null)
		{
			// The single item moves into the new list, and clearing _single drops the reference to
			// it.
			_list = _count == 1 ? [_single] : [];
			_single = default;
			_count = 0;
		}
		return _list;
	}

	public void Add(T item)
	{
		if (_list == null && _count == 0)
		{
			_single = item;
			_count = 1;
		}
		else
			Expand().Add(item);
	}

	public void Insert(int index, T item) => Expand().Insert(index, item);

	public void RemoveAt(int index)
	{
		if (_list != null)
			_list.RemoveAt(index);
		else if ((uint)index >= (uint)_count)
			throw new ArgumentOutOfRangeException(nameof(index));
		else
			Clear();
	}

	public bool Remove(T item)
	{
		int i = IndexOf(item);
		if (i < 0)
			return false;
		RemoveAt(i);
		return true;
	}

	public void Clear()
	{
		// The list is emptied but kept, so a cleared list stays in list mode and later Adds go to
		// it rather than to _single.
		_list?.Clear();
		_single = default;
		_count = 0;
	}

	public int IndexOf(T item)
	{
		if (_list != null)
			return _list.IndexOf(item);
		return _count == 1 && EqualityComparer<T>.Default.Equals(_single, item) ? 0 : -1;
	}

	public bool Contains(T item) => IndexOf(item) >= 0;

	public void CopyTo(T[] array, int arrayIndex)
	{
		for (int i = 0; i < Count; i++)
			array[arrayIndex + i] = this[i];
	}

	public IEnumerator<T> GetEnumerator()
	{
		for (int i = 0; i < Count; i++)
			yield return this[i];
	}

	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
}
