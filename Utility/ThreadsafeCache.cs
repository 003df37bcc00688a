/*
 * Holds a concurrent dictionary mapping object keys to weak references.
 */
using System.Collections.Concurrent;

namespace Utility
{
	public class ThreadsafeCache
	{
		ConcurrentDictionary<object, System.WeakReference> _cache = new ConcurrentDictionary<object, System.WeakReference>();
	}
}
