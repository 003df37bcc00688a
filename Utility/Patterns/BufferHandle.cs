namespace Utility.Patterns;

/// <summary>
/// A buffer lent by a pool; disposing the handle gives the buffer back.
/// </summary>
public sealed class BufferHandle<T> : IDisposable
{
	private Action<T[]> _return;

	public T[] Buffer { get; }

	public BufferHandle(T[] buffer, Action<T[]> giveBack)
	{
		Buffer = buffer;
		_return = giveBack;
	}

	public void Dispose() => Interlocked.Exchange(ref _return, null)?.Invoke(Buffer);
}
