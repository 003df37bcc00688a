/*
 * Extension helpers that add convenience calls and wrappers on top of multi-band resamplers. The
 * allocating overloads size a new array from the target cell count, the point count or the profile
 * count, then fill it through the interface's Memory-based methods. The NaiiveLoop helpers serve
 * banded requests by calling the single-profile methods once per band. The remaining methods wrap
 * a resampler or raster in views for single profiles, gridded rasters, time series, spatial
 * transforms, clipping or composition.
 */
using Geospatial.Transformers;
using Utility.Memory;
using Utility.Progress;

namespace Geospatial.Rasters
{
    public static class IMultiBandResamplerExtensions
    {
        public static T[] Resample<T>(this IMultiBandResampler<T> resampler, ResampleArgs args, int profileIdx)
            where T : unmanaged, IEquatable<T>
        {
            T[] data = new T[args.Raster.CellCount];
            resampler.Resample(args, profileIdx, data);
            return data;
        }

        /// <summary>
        /// Band start+i is written into outData[i] for i from 0 to count-1, so outData needs at
        /// least count entries. With start 2 and count 3, bands 2, 3 and 4 land in entries 0, 1 and
        /// 2.
        /// </summary>
        public static void SamplePoints_NaiiveLoop<T>(this IMultiBandResampler<T> res, Memory<Vectors.Point> points, int start, int count, Memory<T>[] outData)
            where T : unmanaged, IEquatable<T>
        {
            for(int i = 0; i < count; i++)
            {
                res.SamplePoints(points, i + start, outData[i]);
            }
        }

        public static void Resample_NaiiveLoop<T>(this IMultiBandResampler<T> res, ResampleArgs args, int start, int count, Memory<T>[] outData)
            where T : unmanaged, IEquatable<T>
        {
            using ResampleCache cache = new ResampleCache();
            // The same cache goes to each per-band call, so the resampler may reuse it across
            // bands; it is disposed when the loop ends.
            for (int i = 0; i < count; i++)
            {
                res.Resample(args, i + start, outData[i], cache);
            }
        }

        public static T[] SamplePoint<T>(this IMultiBandResampler<T> ts, Vectors.Point point)
            where T : unmanaged, IEquatable<T>
        {
            // Each profile gets a one-element slice of the same array, so profile i lands in
            // buff[i]. With three profiles the slices cover indexes 0, 1 and 2, and the returned
            // array holds one value per profile.
            T[] buff = new T[ts.ProfileCount];
            Memory<T> mem = new Memory<T>(buff);
            Memory<T>[] outData = new Memory<T>[ts.ProfileCount];
            for (int i = 0; i < ts.ProfileCount; i++)
                outData[i] = mem.Slice(i, 1);
      
            ts.SamplePoints(new Vectors.Point[] { point }, 0, ts.ProfileCount, outData);
            return buff;
        }

        public static T[] SamplePoints<T>(this IMultiBandResampler<T> ts, Memory<Vectors.Point> points, int bandIndex)
            where T : unmanaged, IEquatable<T>
        {
            // One value per point, in the order of the points.
            T[] buff = new T[points.Length];
            ts.SamplePoints(points, bandIndex, buff);
            return buff;
        }

        public static T SamplePoint<T>(this IMultiBandResampler<T> ts, Vectors.Point point, int profileIdx)
            where T : unmanaged, IEquatable<T>
        {
            T[] buff = new T[1];
            ts.SamplePoints(new Vectors.Point[] { point }, profileIdx, buff);
            return buff[0];
        }

        public static IResample<T> AsSingleProfile<T>(this IMultiBandResampler<T> rts, int profileIdx)
            where T : unmanaged, IEquatable<T>
        {
            // The resampler is first viewed as banded, then pinned to one profile index so
            // single-profile callers always get that band.
            return new PinnedProfileResampler<T>(rts.AsBandedResampler(), profileIdx);
        }

        public static IRaster<T> AsSingleProfile<T>(this IMultiBandRaster<T> rts, int profileIdx)
            where T : unmanaged, IEquatable<T>
        {
            return new PinnedProfileRasterizer<T>(rts, profileIdx);
        }

        public static IMultiBandRaster<T> AsBandedRaster<T>(this IMultiBandResampler<T> resample, RasterDefinition rasterDef)
            where T : unmanaged, IEquatable<T>
        {
            return new VirtualMultiBandRaster<T>(resample, rasterDef);
        }

        public static IMultiBandRaster<T> AsBandedRaster<T>(this IMultiBandResampler<T> resample, double  cellSize)
            where T : unmanaged, IEquatable<T>
        {
            // The grid covers the resampler's valid extent at the given cell size.
            RasterDefinition def = new RasterDefinition(resample.ValidExtent, cellSize);
            return new VirtualMultiBandRaster<T>(resample, def);
        }

        public static ITimeSeriesResampler<T> AsTimeSeriesResampler<T>(this IMultiBandResampler<T> resampler, IList<DateTime> timesteps)
            where T : unmanaged, IEquatable<T>
        {
            return new VirtualTimeSeriesResampler<T>(resampler.AsBandedResampler(), timesteps);
        }

        public static ITimeSeriesRaster<T> AsTimeSeriesRaster<T>(this IMultiBandResampler<T> resampler, IList<DateTime> timesteps, RasterDefinition raster)
            where T : unmanaged, IEquatable<T>
        {
            // The time series view is rasterised on the given grid.
            return new TimeSeriesRasterizer<T>(new VirtualTimeSeriesResampler<T>(resampler.AsBandedResampler(), timesteps), raster);
        }

        public static IMultiBandResampler<T> WithTransformer<T>(this IMultiBandResampler<T> baseRes, ISpatialTransformer transformer)
            where T : unmanaged, IEquatable<T>
        {
            return new TransformedBandedResampler<T>(baseRes, transformer);
        }

        public static IMultiBandRaster<T> WithRasterTransformer<T>(this IMultiBandRaster<T> baseRes, ISpatialTransformer transformer)
            where T : unmanaged, IEquatable<T>
        {
            return new TransformedBandedRasterizer<T>(baseRes, transformer);
        }

        public static IMultiBandRaster<T> AsClipped<T>(this IMultiBandRaster<T> baseRes, Vectors.Extent ext)
            where T : unmanaged, IEquatable<T>
        {
            // Before clipping, the extent is turned into a pixel range on the source grid using
            // the CenterPixelCovered option.
            return new ClippedBandedRaster<T>(baseRes, baseRes.RasterDefinition.GetPixelRange(ext, PixelRangeOptions.CenterPixelCovered));
        }

        public static IMultiBandRaster<T> AsClipped<T>(this IMultiBandRaster<T> baseRes, PixelRange pr)
            where T : unmanaged, IEquatable<T>
        {
            return new ClippedBandedRaster<T>(baseRes, pr);
        }

        public static IMultiBandResampler<T> ComposeWith<T>(this IMultiBandResampler<T> baseRes, IResample<T> res, ConverterDelegates.Convert<T> composeInPlace)
            where T : unmanaged, IEquatable<T>
        {
            return new ComposedMultiBandResampler<T>(baseRes, res, composeInPlace);
        }

        /// <summary>
        /// The multi-band form throws ArgumentException when the two profile counts differ.
        /// </summary>
        public static IMultiBandResampler<T> ComposeWith<T>(this IMultiBandResampler<T> baseRes, IMultiBandResampler<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
            where T : unmanaged, IEquatable<T>
        {
            return new ComposedMultiBandResampler<T>(baseRes, altResampler, composeInPlace);
        }

        public static ITimeSeriesResampler<T> ComposeWith<T>(this ITimeSeriesResampler<T> baseRes, ITimeSeriesResampler<T> altResampler, ConverterDelegates.Convert<T> composeInPlace)
            where T : unmanaged, IEquatable<T>
        {
            return new ComposedTimeSeriesResampler<T>(baseRes, altResampler, composeInPlace);
        }
    }
}
