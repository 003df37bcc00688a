/*
 * Contract for objects exposing a Size property and a CalculateSize method.
 */
namespace Utility.Memory
{
    public interface ISizeKnown
    {
        public long Size { get; }
        public long CalculateSize();
    }
}
