/*
 * Tests the caching and pooling helpers: a size-bounded cache that evicts the least recently used
 * item, an array cache reached through a keyed view, pools with and without handles, fill-valued
 * buffer pools, and two span helpers in Buffers.
 */
using Utility;
using Utility.Memory;

namespace CSharpTests.Utility;

public class MemoryTests
{
	[Fact]
	public void CacheEvictsTheLeastRecentlyUsedBeyondItsSize()
	{
		var evicted = new List<int>();
		// Sizes come from the array length, so two 10-byte items fill the 20-byte limit.
		var cache = new CacheManager<int, byte[]>(a => a.Length) { MaxCacheSizeBytes = 20 };
		cache.OnItemEvicted += (k, v) => evicted.Add(k);
		int made = 0;
		byte[] Make() { made++; return new byte[10]; }

		var first = cache.GetOrMake(1, Make);
		cache.GetOrMake(2, Make);
		// Reading key 1 again returns the stored array without calling Make, and the later
		// eviction shows it now counts as recently used.
		Assert.Same(first, cache.GetOrMake(1, Make));
		// Key 3 would bring the total to 30 bytes, so key 2, the least recently used, is evicted,
		// leaving 2 items after 3 builds.
		cache.GetOrMake(3, Make);

		Assert.Equal(3, made);
		Assert.Equal([2], evicted);
		Assert.Equal(2, cache.ItemsInCache);

		var arrays = new ArrayCacheManager<string, float>();
		// The view maps int key 1 to "k1", so the direct call finds the array the view built. That
		// array was filled with 2s and its rebuild with 9s is skipped, so the two reads sum to 4.
		var view = arrays.GetView<int>(i => "k" + i);
		float sum = 0;
		view.BuildOrUseExisting(1, 3, m => m.Span.Fill(2), m => sum += m.Span[0]);
		arrays.BuildOrUseExisting("k1", 3, m => m.Span.Fill(9), m => sum += m.Span[2]);
		Assert.Equal(4, sum);
	}

	[Fact]
	public void PoolsHandBackWhatWasReturned()
	{
		var pool = new Pool<List<int>>(() => []);
		var handle = pool.Acquire();
		var list = handle.Data;
		handle.Dispose();
		Assert.Same(list, pool.Acquire().Data);

		var evicted = new List<string>();
		// With room for one resident item, returning "b" after "a" evicts "b", and the next rent
		// hands back "a".
		var names = new NoHandlePool<string>(() => Guid.NewGuid().ToString()) { MaxResidentAllowed = 1, OnEvicted = evicted.Add };
		names.Return("a");
		names.Return("b");
		Assert.Equal(["b"], evicted);
		Assert.Equal("a", names.Rent());

		// The first buffer is acquired and given back. A second acquire from a pool asked for with
		// the same size and fill must hold 7s.
		using (BufferPool<int>.GetBufferPool(4, 7).Acquire()) { }
		using var again = BufferPool<int>.GetBufferPool(4, 7).Acquire();
		Assert.Equal([7, 7, 7, 7], again.Buffer);

		using var owner = SharedMemoryPool<float>.Rent(5, -9999f, out var mem);
		Assert.Equal(5, mem.Length);
		Assert.All(mem.ToArray(), v => Assert.Equal(-9999f, v));
	}

	[Fact]
	public void BuffersCopyIntoASmallerSpanAndSquareRootEachValueOnce()
	{
		var dest = new int[6];
		// The source holds six values but the destination span only four, so only the first four
		// are copied and dest's last two slots stay 0.
		Buffers.ArrayCopyUnsafe<int, int>(new[] { 1, 2, 3, 4, 5, 6 }, dest.AsSpan(0, 4));
		Assert.Equal([1, 2, 3, 4, 0, 0], dest);

		var squares = Enumerable.Repeat(16f, 70).ToArray();
		// Each of the 70 values must be rooted exactly once: 16 becomes 4, not 2.
		Buffers.ArraySqrt(squares);
		Assert.All(squares, v => Assert.Equal(4f, v));
	}
}
