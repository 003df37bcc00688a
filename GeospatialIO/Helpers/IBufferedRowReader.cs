using System;

namespace Geospatial.IO.Helpers
{
    /// <summary>
    /// Interface for buffered row readers
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IBufferedRowReader<T> : IDisposable
    {       
        /// <summary>
        /// Each call yields the next row through value. What happens past the last row depends on
        /// the implementation.
        /// </summary>
        void ReadRow(out T value);
    }
}
