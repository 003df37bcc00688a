using Microsoft.Extensions.Logging;
using Utility.Logging;
using Utility.Progress;

namespace Utility.Memory;

/// <summary>
/// A size-bounded cache. Each value is costed by the size function given at construction; when the
/// total passes <see cref="MaxCacheSizeBytes"/>, the least recently used values are evicted.
/// Values are made outside the cache's lock; if two threads make the same key, the first stored wins.
/// </summary>
public class CacheManager<TKey, TValue> : ICacheManager<TKey, TValue>, ICacheManager
{
	private static readonly ILogger _logger = LogHelper.GetLogger("CacheManager");

	private sealed class Entry
	{
		public TValue Value;
		public long Size;
		public long LastAccess;
	}

	private readonly Dictionary<TKey, Entry> _entries;
	private readonly Func<TValue, long> _sizeOf;
	private readonly object _sync = new();
	private long _clock;
	private long _currentSize;

	public long MaxCacheSizeBytes { get; set; } = 512L * 1024 * 1024;

	public string LogIdentifier { get; set; } = typeof(TValue).Name;

	/// <summary>
	/// When set, cache misses and evictions are reported to it as messages.
	/// </summary>
	public ProgressReporter DebugMessageReporter { get; set; }

	public event Action<TKey, TValue> OnItemEvicted;

	public CacheManager(Func<TValue, long> sizeOf, IEqualityComparer<TKey> comparer = null, bool logEvictions = false)
	{
		_sizeOf = sizeOf;
		_entries = new Dictionary<TKey, Entry>(comparer ?? EqualityComparer<TKey>.Default);
		_logEvictions = logEvictions;
	}

	private readonly bool _logEvictions;

	public int ItemsInCache { get { lock (_sync) return _entries.Count; } }

	public int ActualCacheSize() { lock (_sync) return (int)Math.Min(int.MaxValue, _currentSize); }

	public bool TryGet(TKey key, out TValue value)
	{
		lock (_sync)
		{
			if (_entries.TryGetValue(key, out Entry e))
			{
				e.LastAccess = ++_clock;
				value = e.Value;
				return true;
			}
		}
		value = default;
		return false;
	}

	public TValue GetOrMake(TKey key, Func<TValue> generator) => GetOrMake(key, generator, g => g());

	public TValue GetOrMake<TState>(TKey key, TState state, Func<TState, TValue> generator)
	{
		if (TryGet(key, out TValue value))
			return value;
		DebugMessageReporter?.ReportMessage($"{LogIdentifier}: cache miss for {key}", LogLevel.Debug);
		value = generator(state);
		return Store(key, value, false);
	}

	/// <summary>
	/// Stores <paramref name="value"/> under <paramref name="key"/>, replacing what is there when
	/// <paramref name="replace"/> is set. Returns the value the cache now holds.
	/// </summary>
	public TValue Store(TKey key, TValue value, bool replace)
	{
		List<KeyValuePair<TKey, TValue>> evicted;
		lock (_sync)
		{
			if (_entries.TryGetValue(key, out Entry existing))
			{
				existing.LastAccess = ++_clock;
				if (!replace)
					return existing.Value;
				_currentSize -= existing.Size;
				_entries.Remove(key);
			}
			var e = new Entry { Value = value, Size = _sizeOf(value), LastAccess = ++_clock };
			_entries[key] = e;
			_currentSize += e.Size;
			evicted = EvictOver(MaxCacheSizeBytes, true, key);
		}
		RaiseEvicted(evicted);
		return value;
	}

	private List<KeyValuePair<TKey, TValue>> EvictOver(long limit, bool hasKeep, TKey keep)
	{
		List<KeyValuePair<TKey, TValue>> evicted = null;
		if (_currentSize <= limit)
			return null;
		foreach (var kv in _entries.OrderBy(kv => kv.Value.LastAccess).ToList())
		{
			if (_currentSize <= limit)
				break;
			if (hasKeep && _entries.Comparer.Equals(kv.Key, keep))
				continue;
			_entries.Remove(kv.Key);
			_currentSize -= kv.Value.Size;
			(evicted ??= []).Add(new(kv.Key, kv.Value.Value));
		}
		return evicted;
	}

	private void RaiseEvicted(List<KeyValuePair<TKey, TValue>> evicted)
	{
		if (evicted == null)
			return;
		foreach (var kv in evicted)
		{
			if (_logEvictions)
				_logger.LogDebug("{Cache} evicted {Key}", LogIdentifier, kv.Key);
			DebugMessageReporter?.ReportMessage($"{LogIdentifier}: evicted {kv.Key}", LogLevel.Debug);
			OnItemEvicted?.Invoke(kv.Key, kv.Value);
		}
	}

	public ICacheManager<TKeyTransform, TValue> GetView<TKeyTransform>(Func<TKeyTransform, TKey> keyTransformer)
		=> new CacheView<TKeyTransform>(this, keyTransformer);

	private sealed class CacheView<TViewKey>(CacheManager<TKey, TValue> cache, Func<TViewKey, TKey> map) : ICacheManager<TViewKey, TValue>
	{
		public TValue GetOrMake(TViewKey key, Func<TValue> generator) => cache.GetOrMake(map(key), generator);
		public ICacheManager<T2, TValue> GetView<T2>(Func<T2, TViewKey> keyTransformer) => cache.GetView<T2>(k => map(keyTransformer(k)));
	}

	#region ICacheManager
	int ICacheManager.MaximumCacheSize { get => (int)Math.Min(int.MaxValue, MaxCacheSizeBytes); set => MaxCacheSizeBytes = value; }

	int ICacheManager.CurrentCacheSize => ActualCacheSize();

	public void EvictAll()
	{
		List<KeyValuePair<TKey, TValue>> evicted;
		lock (_sync)
			evicted = EvictOver(-1, false, default);
		RaiseEvicted(evicted);
	}

	public void EvictNeeded()
	{
		List<KeyValuePair<TKey, TValue>> evicted;
		lock (_sync)
			evicted = EvictOver(MaxCacheSizeBytes, false, default);
		RaiseEvicted(evicted);
	}
	#endregion
}

/// <summary>
/// A cache of arrays of unmanaged values, costed by their byte size.
/// </summary>
public class ArrayCacheManager<TKey, TValue> : IArrayCacheManager<TKey, TValue> where TValue : unmanaged
{
	public CacheManager<TKey, TValue[]> CacheManager { get; }

	public ArrayCacheManager() : this(new CacheManager<TKey, TValue[]>(a => (long)a.Length * System.Runtime.CompilerServices.Unsafe.SizeOf<TValue>()))
	{ }

	private ArrayCacheManager(CacheManager<TKey, TValue[]> cache)
	{
		CacheManager = cache;
	}

	public int MaxCacheSizeBytes
	{
		get => (int)Math.Min(int.MaxValue, CacheManager.MaxCacheSizeBytes);
		set => CacheManager.MaxCacheSizeBytes = value;
	}

	public string LogIdentifier { get => CacheManager.LogIdentifier; set => CacheManager.LogIdentifier = value; }

	/// <summary>
	/// Runs <paramref name="operate"/> on the array cached under <paramref name="key"/>, first making it
	/// with <paramref name="size"/> elements and <paramref name="populate"/> when it is not cached.
	/// </summary>
	public void BuildOrUseExisting(TKey key, int size, Action<Memory<TValue>> populate, Action<Memory<TValue>> operate)
	{
		TValue[] arr = CacheManager.GetOrMake(key, (size, populate), s =>
		{
			var a = new TValue[s.size];
			s.populate(a);
			return a;
		});
		operate(arr);
	}

	/// <summary>
	/// Makes a new array for <paramref name="key"/> with <paramref name="populate"/>, replacing any cached one.
	/// </summary>
	public void Touch(TKey key, int size, Action<Memory<TValue>> populate)
	{
		var a = new TValue[size];
		populate(a);
		CacheManager.Store(key, a, true);
	}

	public IArrayCacheManager<TKeyTransform, TValue> GetView<TKeyTransform>(Func<TKeyTransform, TKey> keyTransformer)
		=> new View<TKeyTransform>(this, keyTransformer);

	private sealed class View<TViewKey>(ArrayCacheManager<TKey, TValue> cache, Func<TViewKey, TKey> map) : IArrayCacheManager<TViewKey, TValue>
	{
		public int MaxCacheSizeBytes { get => cache.MaxCacheSizeBytes; set => cache.MaxCacheSizeBytes = value; }
		public string LogIdentifier { get => cache.LogIdentifier; set => cache.LogIdentifier = value; }
		public void BuildOrUseExisting(TViewKey key, int size, Action<Memory<TValue>> populate, Action<Memory<TValue>> operate)
			=> cache.BuildOrUseExisting(map(key), size, populate, operate);
		public IArrayCacheManager<T2, TValue> GetView<T2>(Func<T2, TViewKey> keyTransformer) => cache.GetView<T2>(k => map(keyTransformer(k)));
	}
}
