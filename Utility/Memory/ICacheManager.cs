/*
 * Non-generic cache contract exposing a size limit, current size and eviction calls.
 */
namespace Utility.Memory;
public interface ICacheManager
{
	int MaximumCacheSize { get; set; }
	int CurrentCacheSize { get; }
	void EvictAll();
	void EvictNeeded();
}
