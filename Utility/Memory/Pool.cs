using System.Collections.Concurrent;

namespace Utility.Memory;

/// <summary>
/// A pool of reusable objects made by a factory. At most <see cref="MaxResidentAllowed"/> returned
/// objects are kept; the rest are handed to <see cref="OnEvicted"/> and dropped.
/// </summary>
public class NoHandlePool<T>
{
	private readonly ConcurrentBag<T> _items = [];
	private readonly Func<T> _factory;

	public int MaxResidentAllowed { get; set; } = int.MaxValue;

	public Action<T> OnEvicted { get; set; }

	public int ResidentCount => _items.Count;

	public NoHandlePool(Func<T> factory, int defaultSize = 0)
	{
		_factory = factory;
		for (int i = 0; i < defaultSize; i++)
			_items.Add(factory());
	}

	public T Acquire() => _items.TryTake(out T item) ? item : _factory();

	public T Rent() => Acquire();

	/// <summary>
	/// Returns an item for reuse; a null item (what a failed cast hands back) is not kept.
	/// </summary>
	public void Return(T item)
	{
		if (item is null)
			return;
		if (_items.Count < MaxResidentAllowed)
			_items.Add(item);
		else
			OnEvicted?.Invoke(item);
	}
}

/// <summary>
/// A pool whose objects are lent out in handles; disposing a handle returns its object.
/// </summary>
public class Pool<T>
{
	private readonly NoHandlePool<T> _items;

	public Pool(Func<T> factory, int defaultSize = 0)
	{
		_items = new NoHandlePool<T>(factory, defaultSize);
	}

	public int MaxResidentAllowed { get => _items.MaxResidentAllowed; set => _items.MaxResidentAllowed = value; }

	/// <summary>
	/// Called with each returned object that the pool does not keep.
	/// </summary>
	public Action<T> OnEvicted { get => _items.OnEvicted; set => _items.OnEvicted = value; }

	public PoolHandle<T> Acquire() => new(this, _items.Acquire());

	public void Return(PoolHandle<T> handle) => handle.Dispose();

	internal void ReturnItem(T item) => _items.Return(item);
}

public sealed class PoolHandle<T> : ImOnLoan<T>
{
	private Pool<T> _pool;

	public T Data { get; }

	public T Item => Data;

	internal PoolHandle(Pool<T> pool, T data)
	{
		_pool = pool;
		Data = data;
	}

	public void Dispose() => Interlocked.Exchange(ref _pool, null)?.ReturnItem(Data);
}

/// <summary>
/// A pool of arrays that all hold <see cref="BufferSize"/> elements. A pool made with a fill value
/// fills each buffer with it when the buffer is lent out.
/// </summary>
public class BufferPool<T>
{
	private static readonly ConcurrentDictionary<(int, T), BufferPool<T>> _shared = new();
	private readonly ConcurrentBag<T[]> _buffers = [];
	private readonly bool _fill;
	private readonly T _fillValue;

	public int BufferSize { get; }

	public BufferPool(int bufferSize)
	{
		BufferSize = bufferSize;
	}

	public BufferPool(int bufferSize, T fillValue) : this(bufferSize)
	{
		_fill = true;
		_fillValue = fillValue;
	}

	/// <summary>
	/// The pool shared by every caller asking for this size and fill value.
	/// </summary>
	public static BufferPool<T> GetBufferPool(int bufferSize, T fillValue) =>
		_shared.GetOrAdd((bufferSize, fillValue), k => new BufferPool<T>(k.Item1, k.Item2));

	public Patterns.BufferHandle<T> Acquire()
	{
		if (!_buffers.TryTake(out T[] buf))
			buf = new T[BufferSize];
		if (_fill)
			Array.Fill(buf, _fillValue);
		return new Patterns.BufferHandle<T>(buf, _buffers.Add);
	}
}

/// <summary>
/// Rents arrays of the shared <see cref="System.Buffers.ArrayPool{T}"/>, as memory of exactly the asked length.
/// </summary>
public static class SharedMemoryPool<T>
{
	private sealed class Owner(T[] array, int length) : System.Buffers.IMemoryOwner<T>
	{
		private T[] _array = array;
		public Memory<T> Memory => _array is null ? throw new ObjectDisposedException(nameof(Owner)) : _array.AsMemory(0, length);
		public void Dispose()
		{
			var a = Interlocked.Exchange(ref _array, null);
			if (a != null)
				System.Buffers.ArrayPool<T>.Shared.Return(a);
		}
	}

	/// <summary>
	/// Memory whose contents are whatever the last renter left.
	/// </summary>
	public static System.Buffers.IMemoryOwner<T> RentNoFill(int length, out Memory<T> memory)
	{
		var owner = new Owner(System.Buffers.ArrayPool<T>.Shared.Rent(length), length);
		memory = owner.Memory;
		return owner;
	}

	public static System.Buffers.IMemoryOwner<T> Rent(int length, T fill, out Memory<T> memory)
	{
		var owner = RentNoFill(length, out memory);
		memory.Span.Fill(fill);
		return owner;
	}

	/// <summary>
	/// Memory cleared to default values.
	/// </summary>
	public static System.Buffers.IMemoryOwner<T> Rent(int length, out Memory<T> memory) => Rent(length, default, out memory);

	public static System.Buffers.IMemoryOwner<T> Rent(int length) => Rent(length, out _);
}
