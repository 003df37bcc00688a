namespace Utility.Memory
{
    public interface ICachedElement
    {
        /// <summary>
        /// Ideally, the number of Ticks since when this object was last accessed.
        /// </summary>
        public long LastAccessTime { get; }
    }
}
