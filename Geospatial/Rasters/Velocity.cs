/*
 * Provides a velocity raster that stores either magnitude/direction or Vx/Vy time series and
 * serves both forms on demand, along with extension helpers. VelocityRaster fixes its stored form
 * at construction. For each request it either resamples straight into the outputs or resamples
 * into per-thread scratch buffers and converts through VelocityMath. VelocityRasterizer attaches a
 * raster definition to a velocity resampler and forwards each call to it. The extensions sample
 * single points, wrap velocity sources in transforming decorators and resample a profile over a
 * rasterizer's own grid.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Geospatial.Rasters.Resampling;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    public static class VelocityExtensions
    {
        /// <summary>
        /// Samples a point, returning all (Vx,Vy) pairs over the time range.
        /// </summary>
        public static void SamplePointVxVy<T>(this IVelocityResampler<T> resampler, Point pt, out T[] vx, out T[] vy) where T : struct
        {
            // Point results come back as [time, point] arrays. With a single point, column 0 holds
            // the value for each time step.
            T[,] vxm, vyn;
            resampler.SamplePointsVxVy(new[] {pt}, out vxm, out vyn);
            vx = new T[resampler.Times.Count];
            vy = new T[resampler.Times.Count];
            for (int time = 0; time < resampler.Times.Count; time++)
            {
                vx[time] = vxm[time, 0];
                vy[time] = vyn[time, 0];
            }
        }

        /// <summary>
        /// Returns a new TransformedVelocityResampler wrapping this resampler;
        /// WithTransformer_Raster does the same for rasterizers.
        /// </summary>
        public static IVelocityResampler<float> WithTransformer(this IVelocityResampler<float> resampler,
            ISpatialTransformer transformer, VelocityTransformOptions opts, 
            IValueTransformer<float> magnitudeTransformer, IValueTransformer<float> directionTransformer)
        {
            return new TransformedVelocityResampler(resampler, transformer, opts, magnitudeTransformer, directionTransformer);
        }

        public static IVelocityRasterizer<float> WithTransformer_Raster(this IVelocityRasterizer<float> resampler,
            ISpatialTransformer transformer, VelocityTransformOptions opts, 
            IValueTransformer<float> magnitudeTransformer, IValueTransformer<float> directionTransformer)
        {
            return new TransformedVelocityRasterizer(resampler, transformer, opts, magnitudeTransformer, directionTransformer);
        }

        /// <summary>
        /// Resamples profileIndex over the rasterizer's own full RasterDefinition rather than a
        /// grid chosen by the caller.
        /// </summary>
        public static void GetProfileVxVy<T>(this IVelocityRasterizer<T> rasterizer, int profileIndex, ref T[] vx, ref T[] vy, ref T[] mag) where T : struct
        {
            var args = new ResampleArgs(rasterizer.RasterDefinition);
            rasterizer.ResampleVxVy(args, profileIndex, ref vx, ref vy, ref mag);
        }

        /// <summary>
        /// Binds a resampler to a grid so that it can be used wherever a rasterizer is needed.
        /// </summary>
        public static IVelocityRasterizer<T> AsVelocityRaster<T>(this IVelocityResampler<T> resampler, RasterDefinition raster) where T : struct
        {
            return new VelocityRasterizer<T>(resampler, raster);
        }
    }

    public class VelocityRaster : IVelocityRasterizer<float>
    {
        /// <summary>
        /// Says which pair of series is stored. Only the matching pair of fields is set, and the
        /// other pair stays null.
        /// </summary>
        private enum VelocityDataType
        {
            MagnitudeDirection,
            VxVy
        }

        private readonly ITimeSeriesRaster<float> _mag;
        private readonly ITimeSeriesRaster<float> _dir;
        /// <summary>
        /// Convention of the stored direction series. It is read only in magnitude/direction mode,
        /// so FromVxVy simply passes MathPos.
        /// </summary>
        private readonly DirectionConvention _dirConvention;

        private readonly ITimeSeriesRaster<float> _vx;
        private readonly ITimeSeriesRaster<float> _vy;

        private readonly VelocityDataType _vdt;

        public Extent ValidExtent
        {
            get { return RasterDefinition.Extent; }
        }

        public float? NoDataValue { get; }

        public IReadOnlyList<DateTime> Times { get; }
        public int ProfileCount { get { return Times.Count; } }

        public RasterDefinition RasterDefinition { get; }

        public static VelocityRaster FromMagnitudeDirection(ITimeSeriesRaster<float> magRaster, ITimeSeriesRaster<float> dirRaster, DirectionConvention dirConv)
        {
            return new VelocityRaster(VelocityDataType.MagnitudeDirection, magRaster, dirRaster, dirConv);
        }
        public static VelocityRaster FromMagnitudeDirection(ITimeSeriesRasterDataSource<float> magSource, ITimeSeriesRasterDataSource<float> dirSource, DirectionConvention dirConv)
        {
            return new VelocityRaster(VelocityDataType.MagnitudeDirection, magSource.AsTimeSeriesRasterizer(), dirSource.AsTimeSeriesRasterizer(), dirConv);
        }
        public static VelocityRaster FromVxVy(ITimeSeriesRaster<float> vxRaster, ITimeSeriesRaster<float> vyRaster)
        {
            return new VelocityRaster(VelocityDataType.VxVy, vxRaster, vyRaster, DirectionConvention.MathPos);
        }
        public static VelocityRaster FromVxVy(ITimeSeriesRasterDataSource<float> vxSource, ITimeSeriesRasterDataSource<float> vySource)
        {
            return new VelocityRaster(VelocityDataType.VxVy, vxSource.AsTimeSeriesRasterizer(), vySource.AsTimeSeriesRasterizer(), DirectionConvention.MathPos);
        }

        /// <summary>
        /// Per-thread scratch buffers for intermediate results, so concurrent calls on one instance
        /// never share arrays. After each Resample the buffer, which may have been reallocated, is
        /// stored back so the next call on that thread reuses it.
        /// </summary>
        readonly ThreadLocal<float[]> _tlBufferA = new ThreadLocal<float[]>();
        readonly ThreadLocal<float[]> _tlBufferB = new ThreadLocal<float[]>();

        /// <summary>
        /// Both series must share raster definition and time steps, because each profile index and
        /// cell index is paired across them. RasterDefinition, NoDataValue and Times are then taken
        /// from the first series.
        /// </summary>
        private VelocityRaster(VelocityDataType vdt, ITimeSeriesRaster<float> magOrVx, ITimeSeriesRaster<float> dirOrVy, DirectionConvention dc)
        {
            _vdt = vdt;
            _dirConvention = dc;

            if (magOrVx == null || dirOrVy == null)
                throw new ArgumentNullException();
            if (!magOrVx.RasterDefinition.EqualRasterDefinition(dirOrVy.RasterDefinition))
                throw new ArgumentException("Given Time-Series rasters must have matching RasterDefinitions.");
            if (!magOrVx.Times.SequenceEqual(dirOrVy.Times))
                throw new ArgumentException("Given Time-Series rasters must have matching TimeSteps.");

            if (vdt == VelocityDataType.MagnitudeDirection)
            {
                _mag = magOrVx;
                _dir = dirOrVy;
            }
            else
            {
                _vx = magOrVx;
                _vy = dirOrVy;
            }
            RasterDefinition = magOrVx.RasterDefinition;
            NoDataValue = magOrVx.NoDataValue;
            Times = magOrVx.Times;
        }

        /// <summary>
        /// In Vx/Vy mode the components are resampled straight into the outputs and the magnitude
        /// is computed from them. In magnitude/direction mode both series go into scratch buffers
        /// and are converted to Vx/Vy with the stored convention, and the resampled magnitude is
        /// then copied to outVelMag.
        /// </summary>
        public void ResampleVxVy(ResampleArgs args, int profileIndex, ref float[] outVx, ref float[] outVy, ref float[] outVelMag)
        {
            if (_vdt == VelocityDataType.VxVy)
            {
                _vx.Resample(args, profileIndex, ref outVx);
                _vy.Resample(args, profileIndex, ref outVy);
                args.EnsureBuffer(ref outVelMag, NoDataValue ?? default(float));
                VelocityMath.ComputeMagnitude(outVx, outVy, outVelMag, NoDataValue);
            }
            else
            {
                var magBuf = _tlBufferA.Value;
                var dirBuf = _tlBufferB.Value;
                _mag.Resample(args, profileIndex, ref magBuf);
                _dir.Resample(args, profileIndex, ref dirBuf);
                _tlBufferA.Value = magBuf;
                _tlBufferB.Value = dirBuf;
                // Output buffers are prepared filled with NoDataValue, or with 0 when none is set,
                // before VelocityMath writes into them.
                args.EnsureBuffer(ref outVx, NoDataValue ?? default(float));
                args.EnsureBuffer(ref outVy, NoDataValue ?? default(float));
                VelocityMath.ConvertToVxVy(dirBuf, magBuf, outVx, outVy, NoDataValue, _dirConvention);
                magBuf.ArrayCopyAll(ref outVelMag);
            }
        }
        /// <summary>
        /// Stored Vx/Vy data is converted directly into the desired convention. Stored
        /// magnitude/direction data is resampled into the outputs. If its convention differs from
        /// the desired one, it goes to Vx/Vy with the stored convention and back with the desired
        /// one, overwriting outDir and outMag.
        /// </summary>
        public void ResampleMagDir(ResampleArgs args, int profileIndex, ref float[] outDir, ref float[] outMag, DirectionConvention desiredConvention)
        {
            if (_vdt == VelocityDataType.VxVy)
            {
                var vxBuf = _tlBufferA.Value;
                var vyBuf = _tlBufferB.Value;
                _vx.Resample(args, profileIndex, ref vxBuf);
                _vy.Resample(args, profileIndex, ref vyBuf);
                _tlBufferA.Value = vxBuf;
                _tlBufferB.Value = vyBuf;
                args.EnsureBuffer(ref outDir, NoDataValue ?? default(float));
                args.EnsureBuffer(ref outMag, NoDataValue ?? default(float));

                VelocityMath.ConvertToMagDir(vxBuf, vyBuf, outDir, outMag, NoDataValue, desiredConvention);
            }
            else
            {
                _mag.Resample(args, profileIndex, ref outMag);
                _dir.Resample(args, profileIndex, ref outDir);
                if (_dirConvention != desiredConvention)
                {
                    var vxBuf = _tlBufferA.Value;
                    var vyBuf = _tlBufferB.Value;
                    args.EnsureBuffer(ref vxBuf, NoDataValue ?? default(float));
                    args.EnsureBuffer(ref vyBuf, NoDataValue ?? default(float));
                    _tlBufferA.Value = vxBuf;
                    _tlBufferB.Value = vyBuf;
                    // The order matters: this conversion must read the directions in the stored
                    // convention before the next call overwrites outDir and outMag.
                    VelocityMath.ConvertToVxVy(outDir, outMag, vxBuf, vyBuf, NoDataValue, _dirConvention);
                    VelocityMath.ConvertToMagDir(vxBuf, vyBuf, outDir, outMag, NoDataValue, desiredConvention);
                }
            }
        }
        /// <summary>
        /// Results are [ProfileCount, points.Count] arrays. In magnitude/direction mode the outputs
        /// are allocated fresh, filled with NoDataValue when one is set, and then converted from
        /// the sampled magnitude and direction.
        /// </summary>
        public void SamplePointsVxVy(IList<Point> points, out float[,] outVx, out float[,] outVy)
        {
            if (_vdt == VelocityDataType.VxVy)
            {
                outVx = _vx.SamplePoints(points);
                outVy = _vy.SamplePoints(points);
            }
            else
            {
                var mag = _mag.SamplePoints(points);
                var dir = _dir.SamplePoints(points);
                outVx = new float[ProfileCount, points.Count];
                outVy = new float[ProfileCount, points.Count];
                if (NoDataValue.HasValue)
                {
                    Utility.Buffers.ArraySetAll(outVx, NoDataValue.Value);
                    Utility.Buffers.ArraySetAll(outVy, NoDataValue.Value);
                }
                VelocityMath.ConvertToVxVy(dir, mag, outVx, outVy, NoDataValue, _dirConvention);
            }
        }
    }

    /// <summary>
    /// Enables an IVelocityResampler to create Velocity Rasters.
    /// </summary>
    internal class VelocityRasterizer<T> : IVelocityRasterizer<T> where T : struct
    {
        /// <summary>
        /// Supplies all data; NoDataValue and Times are also read from it.
        /// </summary>
        private readonly IVelocityResampler<T> _resampler;

        public int ProfileCount { get { return Times.Count; } }

        public RasterDefinition RasterDefinition { get; }

        /// <summary>
        /// The valid extent is the whole extent of the attached raster definition and does not
        /// depend on the resampler.
        /// </summary>
        public Extent ValidExtent {
            get { return RasterDefinition.Extent; }
        }

        public T? NoDataValue => _resampler.NoDataValue;

        public IReadOnlyList<DateTime> Times => _resampler.Times;

        public VelocityRasterizer(IVelocityResampler<T> resampler, RasterDefinition raster)
        {
            _resampler = resampler;
            RasterDefinition = raster;
        }

        public void ResampleVxVy(ResampleArgs args, int profileIndex, ref T[] outVx, ref T[] outVy, ref T[] outVelMag)
        {
            _resampler.ResampleVxVy(args, profileIndex, ref outVx, ref outVy, ref outVelMag);
        }

        public void ResampleMagDir(ResampleArgs args, int profileIndex, ref T[] outDir, ref T[] outMag, DirectionConvention dirConvention = DirectionConvention.MathPos)
        {
            _resampler.ResampleMagDir(args, profileIndex, ref outDir, ref outMag, dirConvention);
        }

        public void SamplePointsVxVy(IList<Point> points, out T[,] outVx, out T[,] outVy)
        {
            _resampler.SamplePointsVxVy(points, out outVx, out outVy);
        }
    }
}
