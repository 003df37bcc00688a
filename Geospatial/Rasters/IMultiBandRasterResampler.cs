using Geospatial.Vectors;
using System;

namespace Geospatial.Rasters {
    public interface IMultiBandResampler<T> : ISurface<T> where T : unmanaged, IEquatable<T> {
        int ProfileCount { get; }
        /// <summary>
        /// Resamples one band into outData; the optional cache can be reused across calls.
        /// </summary>
        void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache? cache = null);
        /// <summary>
        /// Fills one output buffer per band, so outData is expected to hold bandCount entries
        /// starting at startBandIndex.
        /// </summary>
        void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData);
        /// <summary>
        /// Samples at given points rather than on a grid; outData again holds one buffer per band.
        /// </summary>
        void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData);
        void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData);
    }
    /// <summary>
    /// Adds raw pixel access to resampling for rasters that hold real cells.
    /// </summary>
    public interface IMultiBandRaster<T> : IMultiBandResampler<T>, ISurface<T>, IRasterDefinition where T : unmanaged, IEquatable<T> {
        /// <summary>
        /// Requests a subsection of the underlying data in row major order, Memory is sized to IBoundable.Columns * IBoundable.Rows = IRaster.Count
        /// </summary>
        void GetRange(PixelRange range, int bandIndex, Memory<T> result);
    }
}
