using System.Collections;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace Utility.Hashing;

/// <summary>
/// Implemented by objects whose content has a hash that stays the same between runs.
/// </summary>
public interface IDataHash
{
	int GetDataHash();
}

/// <summary>
/// Marks a property or field whose value feeds <see cref="Hash.GetDefaultDataHash"/>.
/// </summary>
[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
public sealed class HashContributorAttribute : Attribute
{
}

/// <summary>
/// An MD5 hash built up from the data added to it.
/// </summary>
public class Hash
{
	private readonly IncrementalHash _md5 = IncrementalHash.CreateHash(HashAlgorithmName.MD5);

	public void Add(byte[] bytes) => _md5.AppendData(bytes);

	public void Add(string text) => _md5.AppendData(System.Text.Encoding.UTF8.GetBytes(text ?? ""));

	public void Add<T>(T[] values) where T : unmanaged => _md5.AppendData(MemoryMarshal.AsBytes(values.AsSpan()));

	public void Add<T>(ReadOnlySpan<T> values) where T : unmanaged => _md5.AppendData(MemoryMarshal.AsBytes(values));

	public byte[] HashBytes() => _md5.GetCurrentHash();

	/// <summary>
	/// The hash so far as upper-case hex.
	/// </summary>
	public string HashString() => Convert.ToHexString(HashBytes());

	public static bool HashEquals(byte[] a, byte[] b) => a != null && b != null && a.AsSpan().SequenceEqual(b);

	/// <summary>
	/// Combines the hash codes of the given values, in order; null counts as zero.
	/// </summary>
	public static int Combine(params object[] values)
	{
		var hc = new HashCode();
		foreach (object v in values)
			hc.Add(v?.GetHashCode() ?? 0);
		return hc.ToHashCode();
	}

	public static int Combine<T>(IEnumerable<T> values) => Combine(values.Cast<object>().ToArray());

	/// <summary>
	/// A hash of the values of the [HashContributor] properties and fields of <paramref name="obj"/>,
	/// taken in name order. Values that are <see cref="IDataHash"/> give their data hash; sequences
	/// give their elements; other values give their invariant text, so the result is the same in
	/// every run.
	/// </summary>
	public static int GetDefaultDataHash(object obj)
	{
		var hash = new Hash();
		var members = obj.GetType().GetMembers(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance)
			.Where(m => m is PropertyInfo or FieldInfo && m.IsDefined(typeof(HashContributorAttribute), true))
			.OrderBy(m => m.Name, StringComparer.Ordinal);
		foreach (MemberInfo m in members)
		{
			hash.Add(m.Name);
			AddValue(hash, m is PropertyInfo p ? p.GetValue(obj) : ((FieldInfo)m).GetValue(obj));
		}
		return BitConverter.ToInt32(hash.HashBytes(), 0);
	}

	private static void AddValue(Hash hash, object value)
	{
		switch (value)
		{
			case null:
				hash.Add("\0null");
				break;
			case IDataHash dh:
				hash.Add(BitConverter.GetBytes(dh.GetDataHash()));
				break;
			case string s:
				hash.Add(s);
				break;
			case IEnumerable e:
				foreach (object item in e)
					AddValue(hash, item);
				break;
			default:
				hash.Add(Convert.ToString(value, CultureInfo.InvariantCulture));
				break;
		}
	}
}

/// <summary>
/// Items grouped by a key taken from each item. Indexes made over the same set share it, so the set
/// holds every item added through any of them.
/// </summary>
public class Index<T, TKey>
{
	private readonly Dictionary<TKey, List<T>> _items = [];
	private readonly Func<T, TKey> _key;
	private readonly HashSet<T> _all;

	public Index(Func<T, TKey> key, HashSet<T> items = null)
	{
		_key = key;
		_all = items ?? [];
	}

	public void Add(T item)
	{
		_all.Add(item);
		TKey k = _key(item);
		if (!_items.TryGetValue(k, out List<T> list))
			_items[k] = list = [];
		list.Add(item);
	}

	/// <summary>
	/// The items with key <paramref name="key"/>; an empty list when there are none.
	/// </summary>
	public List<T> GetItems(TKey key) => _items.TryGetValue(key, out List<T> list) ? [.. list] : [];
}

/// <summary>
/// Items looked up by a key that no two of them share.
/// </summary>
public class UniqueIndex<T, TKey>
{
	private readonly Dictionary<TKey, T> _items = [];
	private readonly Func<T, TKey> _key;
	private readonly HashSet<T> _all;

	public UniqueIndex(Func<T, TKey> key, HashSet<T> items = null)
	{
		_key = key;
		_all = items ?? [];
	}

	/// <summary>
	/// Adds the item; throws when another item already has its key.
	/// </summary>
	public void Add(T item)
	{
		_items.Add(_key(item), item);
		_all.Add(item);
	}

	public T GetItemOrDefault(TKey key) => _items.GetValueOrDefault(key);
}
