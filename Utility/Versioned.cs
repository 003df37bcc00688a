using System;

namespace Utility
{
    /// <summary>Represents an object that is lazily loaded upon access but can also be versioned, allowing
    /// the object to be recomputed when the version changes. Useful for caching data structures that will
    /// be accessed often.</summary>
    public class Versioned<T>
    {
        public T Item;
        /// <summary>
        /// long.MinValue is the initial version, before anything has been computed.
        /// </summary>
        public long Version = long.MinValue;
        public Versioned() { }
        /// <summary>
        /// Item and Version are passed by ref so the helper can replace the cached value and its
        /// version in place when actualVersion differs.
        /// </summary>
        public T Get(long actualVersion, Func<T> compute) { return LazyThreadsafe<T>.EnsureVersion(ref Item, ref Version, actualVersion, this, compute); }
        public T Get<K>(long actualVersion, K k, Func<K, T> compute) { return LazyThreadsafe<T>.EnsureVersion<K>(ref Item, ref Version, actualVersion, this, k, compute); }
        /// <summary>
        /// These variants take no lock object. Callers must ensure no concurrent access.
        /// </summary>
        public T Get_NotThreadsafe(long actualVersion, Func<T> compute) { return LazyThreadsafe<T>.EnsureVersion_NotThreadsafe(ref Item, ref Version, actualVersion, compute); }
        public T Get_NotThreadsafe<K>(long actualVersion, K k, Func<K, T> compute) { return LazyThreadsafe<T>.EnsureVersion_NotThreadsafe<K>(ref Item, ref Version, actualVersion, k, compute); }
    }

}
