using Utility.Memory;

namespace Utility.VisualElements;

/// <summary>
/// Base of the providers that hand out pooled visual elements.
/// </summary>
public class PoolProvider<T>(Func<T> factory, int defaultSize = 0) : NoHandlePool<T>(factory, defaultSize)
{
}
