/*
 * Disposable wrapper contract exposing a single Item of type T.
 */
namespace Utility.Memory;

public interface ImOnLoan<T> : IDisposable
{
    public T Item { get; }
}
