using Geospatial.Vectors;
using Utility;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Represents an interface that provides non-data value null presence and its corresponding non-data value for a given
    /// <typeparamref name="T"/>
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface ISurface<T> where T : struct
    {
        /// <summary>
        /// This is the area holding real data, which can be smaller than the full grid.
        /// </summary>
        Extent ValidExtent { get; }

        /// <summary>If the data source defines a no data value, returns it.  Else returns null.</summary>
        T? NoDataValue { get; } // might want to also have some kind of HasNoDataValue...but can be answered by checking if noDataValue is null
    }

    /// <summary>
    /// A Raster data source is an object that defines a rectangular subsection of a large seamless 2-d array (see Raster)
    /// Specifically, this object defines the array sizes, which may or may not include some amount of internal padding area in a boarder around the edge
    /// Also defines the stream position (i.e. a linear serialization of the 2-d array) where the IsValid area begins without padding
    /// </summary>
    public interface IRasterDataSource<T> : IRasterDefinition, ISurface<T> where T : unmanaged
    {
        /// <summary>
        /// When false, callers must make ReadBlock calls one at a time.
        /// </summary>
        bool CanReadBlocksInParallel { get; }

        /// <summary>
        /// The actual on-disk storage size for each ReadBlock's buffer (T[block.Total])...may not equal ValidSize/Count if data is on the edge
        /// of the data source (see isOutside parameter)
        /// </summary>
        BlockSize BlockSize { get; }

        /// <summary>
        /// Reads a horizontal block of data from a source. Note that because data may be in-memory at the time it is read,
        /// the size of the buffer in block may need to equal Size.
        /// If you know the block falls entirely inside the bounds of the rastr data, can use BlockSize as the buffer size allocated
        /// </summary>
        void ReadBlock(int blockIndex, ref T[] block);
    }

    /// <summary>
    /// Represents whether or not the interpolation will be nearest neighbor, linear or smooth
    /// </summary>
    public enum InterpolationMode
    {
        /// <summary>
        /// The Description text is the label shown for each mode; Linear is shown as Render-Block.
        /// </summary>
        [System.ComponentModel.Description("Nearest")] Nearest,
        [System.ComponentModel.Description("Render-Block")] Linear,
        [System.ComponentModel.Description("Smooth")] Smooth,
        [System.ComponentModel.Description("Area Avg")] AreaAveraged,
        [System.ComponentModel.Description("Hybrid")] Hybrid,
    }
}
