namespace Utility.DataStructures;

/// <summary>
/// A one-to-one map that can be read in both directions.
/// </summary>
public class Map<TKey, TValue>
{
	private readonly Dictionary<TKey, TValue> _forward = [];
	private readonly Dictionary<TValue, TKey> _backward = [];

	public IReadOnlyDictionary<TKey, TValue> Forward => _forward;
	public IReadOnlyDictionary<TValue, TKey> Backward => _backward;

	public int Count => _forward.Count;

	/// <summary>
	/// Adds the pair; throws when the key or the value is already mapped.
	/// </summary>
	public void Add(TKey key, TValue value)
	{
		if (_backward.ContainsKey(value))
			throw new ArgumentException($"The value {value} is already mapped.", nameof(value));
		_forward.Add(key, value);
		_backward.Add(value, key);
	}

	public bool ContainsKey(TKey key) => _forward.ContainsKey(key);
	public bool ContainsValue(TValue value) => _backward.ContainsKey(value);

	public void Clear()
	{
		_forward.Clear();
		_backward.Clear();
	}
}

/// <summary>
/// A hash set exposed read-only in a type's surface while its owner keeps writing to it as a
/// <see cref="HashSet{T}"/>.
/// </summary>
public class ReadOnlyHashSet<T> : HashSet<T>, IReadOnlySet<T>
{
}
