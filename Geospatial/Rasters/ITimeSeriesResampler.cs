using System;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    public interface IVelocityResampler<T> : ISurface<T>, IDiscreteTimesteps where T: struct
    {
        /// <summary>
        /// Fills the x, y and magnitude arrays for one band; all three are by ref and may be
        /// replaced.
        /// </summary>
        void ResampleVxVy(ResampleArgs args, int profileIndex, ref T[] outVx, ref T[] outVy, ref T[] outVelMag);
        /// <summary>
        /// Directions follow the given convention, which is Oceanographic when none is passed.
        /// </summary>
        void ResampleMagDir(ResampleArgs args, int profileIndex, ref T[] outDir, ref T[] outMag, DirectionConvention dirConvention = DirectionConvention.Oceanographic);

        /// <summary>
        /// The outputs are 2-d arrays covering every point at each timestep.
        /// </summary>
        void SamplePointsVxVy(System.Collections.Generic.IList<Point> points, out T[,] outVx, out T[,] outVy);
    }

    /// <summary>
    /// Raster-like data source of potentially-dynamic spatiotemporal data (like stage or velocity data)
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface ITimeSeriesResampler<T> : IBandedResampler<T>, ISurface<T>, IDiscreteTimesteps where T : struct
    {
        /// <summary>
        /// Allows this ITimeSeriesResampler to be resampled at any arbitrary time instead of just the provided Timesteps
        /// </summary>
        bool CanInterpolateTimesteps { get; }

        /// <summary>
        /// Samples at an arbitrary time; check CanInterpolateTimesteps before asking for a time
        /// that is not in Times.
        /// </summary>
        void Resample(ResampleArgs args, DateTime time, ref T[] outData);

        /// <summary>
        /// Returns the full time history at one point.
        /// </summary>
        TimeSeries SamplePointTimeSeries(Point pt);

        /// <summary>
        /// Raised by a series that grows after it is made (a run still writing). A fixed series
        /// never raises it, and by default keeps no handlers.
        /// </summary>
        event TimestepAddedEvent TimestepAdded { add { } remove { } }
    }
}
