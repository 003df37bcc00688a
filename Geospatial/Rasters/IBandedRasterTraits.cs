using Utility;
using Utility.DataStructures;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Represents an object that can resample
    /// </summary>
    public interface IBandedRasterDataSource<T> : IRasterDefinition, ISurface<T> where T : struct, System.IEquatable<T>
    {
        /// <summary>
        /// When false, callers must make ReadBlock calls one at a time.
        /// </summary>
        bool CanReadBlocksInParallel { get; }

        /// <summary>
        /// The actual on-disk storage size for each band (T[block.Total])...may not equal ValidSize/Count if data is on the edge
        /// of the data source (see isOutside parameter)
        /// </summary>
        BlockSize BlockSize { get; }

        /// <summary>
        /// Returns total number of horizontal rasters degerived within (i.e Count of ReadBlock[BlockSize]lt;
        /// </summary>
        int ProfileCount { get; }

        /// <summary>
        /// Reads a horizontal block of data from a source. Note that because data may be in-memory at the time it is read,
        /// the size of the buffer in block may need to equal Size.
        /// If you know the block falls entirely inside the bounds of the rastr data, can use BlockSize as the buffer size allocated
        /// </summary>
        /// <param name="profileIndex"></param>
        /// <param name="blockIndex"></param>
        /// <param name="block"></param>
        void ReadBlock(int profileIndex, int blockIndex, ref T[] block);
        /// <summary>
        /// This is the block size for column chunks, used by ReadVerticalBlock in place of
        /// BlockSize.
        /// </summary>
        BlockSize VerticallyChunkedBlockSize { get; }
        /// <summary>
        /// The block buffer is passed by ref, so an implementation may replace it with one of the
        /// right size.
        /// </summary>
        void ReadVerticalBlock(int verticalBlockIndex, ref T[] block);
    }

    /// <summary>
    /// Represents an object that can supply raster data in the form of individual
    /// bands (i.e. lines of raster data)
    /// </summary>
    public interface IBandedRaster<T> : IBandedResampler<T>, ISurface<T>, IRasterDefinition where T : struct
    {
        /// <summary>
        /// Gets the profile i.e. Band of data signified by index
        /// </summary>
        void GetProfile(int profileIndex, ref T[] outData);
    }

    /// <summary>
    /// Represents an object that can provide resampled values as bands via IBandedRasterTraits
    /// </summary>
    public interface IBandedResampler<T> : ISurface<T> where T : struct
    {
        /// <summary>
        /// When false, callers must make Resample calls on this object one at a time.
        /// </summary>
        bool CanResampleInParallel { get; }

        /// <summary>
        /// Returns the total number of raster bands contained within this object (i.e Count of Resample(lt;T[]&gt;)
        /// </summary>
        int ProfileCount { get; }
        /// <summary>
        /// Fills outData with the band given by profileIndex, which runs from 0 to ProfileCount
        /// minus 1.
        /// </summary>
        void Resample(ResampleArgs args, int profileIndex, ref T[] outData);

        /// <summary>
        /// Fills all bands at once, as a 2-d array of band by value.
        /// </summary>
        void Resample(ResampleArgs args, ref T[,] outData);

        /// <summary>
        /// Samples every band at each point; SamplePoints with a profileIndex reads only one band.
        /// </summary>
        T[,] SamplePoints(IList<Point> points);

        /// <summary>
        /// The result has one value per point, in the same order as the points.
        /// </summary>
        T[] SamplePoints(IList<Point> points, int profileIndex);
    }
}
