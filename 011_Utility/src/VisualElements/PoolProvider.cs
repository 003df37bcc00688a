using Utility.Memory;

namespace Utility.VisualElements;

/// <summary>
/// Base of the providers that hand out pooled visual elements.
/// </summary>
public class PoolProvider<T>(Func<T> factory) : NoHandlePool<T>(factory)
{
}
