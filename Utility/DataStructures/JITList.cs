/*
 * Presents a fixed number of lazily computed items as a read-only list. The indexer checks the
 * range and then either calls the resolver on each read or, with caching, fills each slot once.
 * Search, copying and enumeration all read through the indexer, so they resolve items too.
 */
using System.Collections;

namespace Utility.DataStructures;

/// <summary>
/// A read-only list of a fixed count whose items are made by <c>resolver(index)</c> when they are
/// read. With element caching each item is made once and kept; without it, every read makes it
/// again.
/// </summary>
public class JITList<T> : IList<T>, IReadOnlyList<T>
{
	private readonly Func<int, T> _resolver;
	private readonly T[] _cache;
	private readonly bool[] _resolved;
	private readonly object _lock = new object();

	public JITList(int count, bool doElementCaching, Func<int, T> resolver)
	{
		Count = count;
		_resolver = resolver ?? throw new ArgumentNullException(nameof(resolver));
		if ( doElementCaching )
		{
			_cache = new T[count];
			_resolved = new bool[count];
		}
	}

	public int Count { get; }
	public bool IsReadOnly => true;

	public T this[int index]
	{
		get
		{
			if ( (uint)index >= (uint)Count ) throw new ArgumentOutOfRangeException(nameof(index));
			// Without caching, the resolver runs on every read and may run on several threads at
			// once.
			if ( _cache is null ) return _resolver(index);
			// The flag is set after the item is stored in its slot, so a reader that sees true
			// also sees the item. One lock guards every index, so resolver calls run one at a
			// time. If the resolver throws, the flag stays false and the next read tries again.
			if ( Volatile.Read(ref _resolved[index]) ) return _cache[index];
			lock ( _lock )
			{
				if ( !_resolved[index] )
				{
					_cache[index] = _resolver(index);
					Volatile.Write(ref _resolved[index], true);
				}
				return _cache[index];
			}
		}
		set => throw new NotSupportedException();
	}

	public int IndexOf(T item)
	{
		for ( int i = 0; i < Count; i++ )
			if ( EqualityComparer<T>.Default.Equals(this[i], item) ) return i;
		return -1;
	}
	public bool Contains(T item) => IndexOf(item) >= 0;
	public void CopyTo(T[] array, int arrayIndex)
	{
		for ( int i = 0; i < Count; i++ ) array[arrayIndex + i] = this[i];
	}
	public IEnumerator<T> GetEnumerator()
	{
		for ( int i = 0; i < Count; i++ ) yield return this[i];
	}
	IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

	public void Add(T item) => throw new NotSupportedException();
	public void Clear() => throw new NotSupportedException();
	public void Insert(int index, T item) => throw new NotSupportedException();
	public bool Remove(T item) => throw new NotSupportedException();
	public void RemoveAt(int index) => throw new NotSupportedException();
}
