/*
 * Contract for keyed caching of Memory<TValue> buffers of unmanaged elements, with a byte limit, a
 * log label, fill and use callbacks, and key-mapped views.
 */
using System.Buffers;

namespace Utility.Memory;
public interface IArrayCacheManager<TKey, TValue> where TValue : unmanaged
{
	public int MaxCacheSizeBytes { get; set; }
	public string LogIdentifier { get; set; }
	public void BuildOrUseExisting(TKey key, int size, Action<Memory<TValue>> populate, Action<Memory<TValue>> operate);
	public IArrayCacheManager<TKeyTransform, TValue> GetView<TKeyTransform>(Func<TKeyTransform, TKey> keyTransformer);
}
