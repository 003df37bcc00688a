using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Bridges between the two banded resampler forms: IMultiBandResampler (Memory buffers) and
    /// IBandedResampler (ref arrays), and finds timesteps by exact time.
    /// </summary>
    public static class MultiBandResamplerAdapters
    {
        /// <summary>
        /// Presents a Memory-based banded resampler through the ref-array IBandedResampler form.
        /// </summary>
        public static IBandedResampler<T> AsBandedResampler<T>(this IMultiBandResampler<T> resampler)
            where T : unmanaged, IEquatable<T>
        {
            if (resampler is IBandedResampler<T> already)
                return already;
            return new MultiBandAsBandedResampler<T>(resampler);
        }

        /// <summary>
        /// Presents a Memory-based banded raster through the ref-array IBandedRaster form.
        /// </summary>
        public static IBandedRaster<T> ToBandedRasterView<T>(this IMultiBandRaster<T> raster)
            where T : unmanaged, IEquatable<T>
        {
            if (raster is IBandedRaster<T> already)
                return already;
            return new MultiBandAsBandedRaster<T>(raster);
        }

        /// <summary>
        /// Index of the exact time in Times, or -1 when the series has no step at that time. Times
        /// must be ascending.
        /// </summary>
        public static int IndexOfTime(this IDiscreteTimesteps series, DateTime time)
        {
            if (series == null)
                return -1;
            var times = series.Times;
            int lo = 0, hi = times.Count - 1;
            while (lo <= hi)
            {
                int mid = lo + ((hi - lo) >> 1);
                int c = times[mid].CompareTo(time);
                if (c == 0) return mid;
                if (c < 0) lo = mid + 1; else hi = mid - 1;
            }
            return -1;
        }
    }

    /// <summary>
    /// IBandedResampler view of an IMultiBandResampler. Two-dimensional results are indexed
    /// [profile, cell] and [profile, point].
    /// </summary>
    internal class MultiBandAsBandedResampler<T> : IBandedResampler<T> where T : unmanaged, IEquatable<T>
    {
        private readonly IMultiBandResampler<T> _res;

        public MultiBandAsBandedResampler(IMultiBandResampler<T> res)
        {
            _res = res ?? throw new ArgumentNullException(nameof(res));
        }

        /// <summary>
        /// The Memory form makes no promise about concurrent calls, so callers go one at a time.
        /// </summary>
        public bool CanResampleInParallel => false;
        public int ProfileCount => _res.ProfileCount;
        public Extent ValidExtent => _res.ValidExtent;
        public T? NoDataValue => _res.NoDataValue;

        public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
        {
            if (outData == null || outData.Length != args.Raster.CellCount)
                outData = new T[args.Raster.CellCount];
            _res.Resample(args, profileIndex, outData);
        }

        public void Resample(ResampleArgs args, ref T[,] outData)
        {
            int n = args.Raster.CellCount;
            int bands = ProfileCount;
            if (outData == null || outData.GetLength(0) != bands || outData.GetLength(1) != n)
                outData = new T[bands, n];
            var band = new T[n];
            using var cache = new ResampleCache();
            for (int b = 0; b < bands; b++)
            {
                _res.Resample(args, b, band, cache);
                for (int i = 0; i < n; i++)
                    outData[b, i] = band[i];
            }
        }

        public T[,] SamplePoints(IList<Point> points)
        {
            var pts = points as Point[] ?? points.ToArray();
            int bands = ProfileCount;
            var ret = new T[bands, pts.Length];
            var vals = new T[pts.Length];
            for (int b = 0; b < bands; b++)
            {
                _res.SamplePoints(pts, b, vals);
                for (int i = 0; i < pts.Length; i++)
                    ret[b, i] = vals[i];
            }
            return ret;
        }

        public T[] SamplePoints(IList<Point> points, int profileIndex)
        {
            var pts = points as Point[] ?? points.ToArray();
            var vals = new T[pts.Length];
            _res.SamplePoints(pts, profileIndex, vals);
            return vals;
        }
    }

    /// <summary>
    /// IBandedRaster view of an IMultiBandRaster: GetProfile reads the whole grid of one band.
    /// </summary>
    internal class MultiBandAsBandedRaster<T> : MultiBandAsBandedResampler<T>, IBandedRaster<T> where T : unmanaged, IEquatable<T>
    {
        private readonly IMultiBandRaster<T> _raster;

        public MultiBandAsBandedRaster(IMultiBandRaster<T> raster) : base(raster)
        {
            _raster = raster;
        }

        public RasterDefinition RasterDefinition => _raster.RasterDefinition;

        public void GetProfile(int profileIndex, ref T[] outData)
        {
            var def = _raster.RasterDefinition;
            if (outData == null || outData.Length != def.CellCount)
                outData = new T[def.CellCount];
            _raster.GetRange(new PixelRange(0, def.Rows - 1, 0, def.Cols - 1), profileIndex, outData);
        }
    }

    /// <summary>
    /// A banded resampler fixed to one grid: GetRange resamples the sub-grid the range covers.
    /// </summary>
    internal class VirtualMultiBandRaster<T> : IMultiBandRaster<T> where T : unmanaged, IEquatable<T>
    {
        private readonly IMultiBandResampler<T> _res;

        public VirtualMultiBandRaster(IMultiBandResampler<T> res, RasterDefinition rdef)
        {
            _res = res ?? throw new ArgumentNullException(nameof(res));
            RasterDefinition = rdef;
        }

        public RasterDefinition RasterDefinition { get; }
        public int ProfileCount => _res.ProfileCount;
        public Extent ValidExtent => _res.ValidExtent;
        public T? NoDataValue => _res.NoDataValue;

        public void GetRange(PixelRange range, int bandIndex, Memory<T> result)
        {
            _res.Resample(new ResampleArgs(RasterDefinition.GetSubRaster(range), InterpolationMode.Nearest), bandIndex, result);
        }

        public void Resample(ResampleArgs args, int bandIndex, Memory<T> outData, ResampleCache? cache = null)
            => _res.Resample(args, bandIndex, outData, cache);

        public void Resample(ResampleArgs args, int startBandIndex, int bandCount, Memory<T>[] outData)
            => _res.Resample(args, startBandIndex, bandCount, outData);

        public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
            => _res.SamplePoints(points, startBandIndex, bandCount, outData);

        public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData)
            => _res.SamplePoints(points, bandIndex, outData);
    }
}
