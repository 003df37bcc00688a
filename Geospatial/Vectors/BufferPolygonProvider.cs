namespace Geospatial.Vectors
{

    /// <summary>
    /// This is a stub used for profiling and testing.  Don't use this.
    /// </summary>
    public class BufferPolygonProvider : IBufferPolygon
    {
        /// <summary>
        /// Returns the input as is; distance is ignored.
        /// </summary>
        public Polygon Buffer( Polygon input, double distance )
        { return input; }
    }
}
