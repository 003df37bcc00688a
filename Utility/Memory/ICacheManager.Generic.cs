/*
 * Keyed get-or-create cache contract; GetView maps another key type onto TKey.
 */
namespace Utility.Memory;
public interface ICacheManager<TKey, TValue>
{
	public TValue GetOrMake(TKey key, Func<TValue> generator);
	public ICacheManager<TKeyTransform, TValue> GetView<TKeyTransform>(Func<TKeyTransform, TKey> keyTransformer);
}
