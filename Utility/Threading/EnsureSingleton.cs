/*
 * Guards against overlapping runs with an interlocked counter. Lock or Start raises it to 1 and
 * returns this object, whose Dispose lowers it again, so a using block holds the guard and a
 * second concurrent Start throws.
 */
namespace Utility.Threading;

public class EnsureSingleton : IDisposable
{
    private int _count;

    public EnsureSingleton(bool autoStart = false)
    {
        _count = 0;

        if (autoStart)
        {
            Start();
        }
    }

    public IDisposable Lock()
    {
        return Start();
    }

    public IDisposable Start()
    {
        var value = Interlocked.Increment(ref _count);
        if (value > 1)
        {
            // Undo this call's increment so the holder's count stays at 1.
            Interlocked.Decrement(ref _count);
            throw new Exception("Multi-execution detected.");
        }

        if (value <= 0)
        {
            throw new Exception("Usage error detected - execution count was negative.");
        }

        return this;
    }

    public bool IsRunning => _count > 0;

    public void Dispose()
    {
        Interlocked.Decrement(ref _count);
    }
}
