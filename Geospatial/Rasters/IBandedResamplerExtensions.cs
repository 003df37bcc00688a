/*
 * Adapters and extension methods for banded resamplers: one-shot reads that allocate their own
 * output, single-point sampling, and wrappers that view a resampler as a single-profile resampler,
 * a banded raster or a time series. It also defines wrappers that put a resampler or raster into
 * another coordinate space through an ISpatialTransformer. A target request is first mapped back
 * into the source space with the inverted transformer. The source is resampled there, and the
 * result is then warped cell by cell onto the requested grid.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility;
using System.Linq;
using Geospatial.Transformers;

namespace Geospatial.Rasters
{
    public static partial class IBandedResamplerExtensions
    {
        public static T[] Resample<T>(this IBandedResampler<T> resampler, ResampleArgs args, int profileIdx) where T : struct
        {
            T[] result = null;
            resampler.Resample(args, profileIdx, ref result);
            return result;
        }
        public static T[] SamplePoint<T>(this IBandedResampler<T> ts, Vectors.Point point) where T : struct
        {
            // Samples a single point and flattens the resulting [band, 1] grid into an array with
            // one value per band.
            var tmp = ts.SamplePoints(new List<Vectors.Point> { point });
            T[] result = null;
            Utility.Buffers.ArrayCopyAll(tmp, ref result);
            return result;
        }
        public static T SamplePoint<T>(this IBandedResampler<T> ts, Vectors.Point point, int profileIdx) where T : struct
        {
            return ts.SamplePoints(new List<Vectors.Point> { point },profileIdx)[0];
        }
        public static IResample<T> AsResampler<T>(this IBandedResampler<T> rts, int profileIdx) where T : struct
        {
            return new PinnedProfileResampler<T>(rts, profileIdx);
        }



        public static IBandedRaster<T> AsBandedRaster<T>(this IBandedResampler<T> resample, RasterDefinition rasterDef) where T: struct
        {
            return new VirtualBandedRaster<T>(resample, rasterDef);
        }
        /// <summary>
        /// Builds the grid from the resampler's valid extent and the given cell size, so the raster
        /// covers exactly the area the source reports as valid.
        /// </summary>
        public static IBandedRaster<T> AsBandedRaster<T>(this IBandedResampler<T> resample, double cellSize) where T : struct
        {
            var rd = new RasterDefinition(resample.ValidExtent, cellSize);
            return new VirtualBandedRaster<T>(resample, rd);
        }

        public static ITimeSeriesResampler<T> AsTimeSeriesResampler<T>(this IBandedResampler<T> resampler,
            IList<DateTime> timesteps) where T : struct
        {
            return new VirtualTimeSeriesResampler<T>(resampler, timesteps);
        }

        public static IBandedResampler<T> WithTransformer<T>(this IBandedResampler<T> baseRes,
            ISpatialTransformer transformer)
            where T : struct
        {
            return new TransformedBandedResampler<T>(baseRes, transformer);
        }

        public static IBandedRaster<T> WithRasterTransformer<T>(this IBandedRaster<T> baseRes,
            ISpatialTransformer transformer)
            where T : struct
        {
            return new TransformedBandedRasterizer<T>(baseRes, transformer);
        }

        internal partial class TransformedBandedResampler<T> : IBandedResampler<T> where T : struct
        {
            /// <summary>
            /// Holds the source resampler plus the transformer in both directions; the inverse is
            /// computed once in the constructor and reused on every resample.
            /// </summary>
            private readonly IBandedResampler<T> _baseRes;
            private readonly ISpatialTransformer _transformer;
            protected readonly ISpatialTransformer _reversed;
            public bool CanResampleInParallel => _baseRes.CanResampleInParallel;
            public int ProfileCount => _baseRes.ProfileCount;
            public Extent ValidExtent { get; }
            public T? NoDataValue => _baseRes.NoDataValue;
            public TransformedBandedResampler(IBandedResampler<T> baseRes, ISpatialTransformer transformer)
            {
                _baseRes = baseRes;
                _transformer = transformer;
                _reversed = transformer.GetInvertedTransformer();
                // The valid extent is moved forward into the target space, while requests are
                // mapped back with the inverse.
                ValidExtent = baseRes.ValidExtent.Transform(transformer);
            }
            public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
            {
                // The output is sized before the transform attempt, so when the request can't be
                // mapped back into the source space the call returns a correctly sized buffer that
                // nothing has written to.
                Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
                if (!args.TryTransform(_reversed, out var t)) return;
                T[] tmp = null;
                _baseRes.Resample(t, profileIndex, ref tmp);
                // The source data sits on the back-transformed grid t.Raster; WarpData maps it
                // onto the requested grid through the inverse transformer.
                RasterOperations.WarpData(t.Raster, tmp, args.Raster, ref outData, _reversed);
            }
            public void Resample(ResampleArgs args, ref T[,] outData)
            {
                var pfCount = ProfileCount;
                Utility.Buffers.EnsureArraySize(ref outData, pfCount, args.Raster.CellCount);
                // A ref parameter can't be used inside a lambda, so the callback writes through
                // this local copy of the reference.
                var tmpOutData = outData;
                if (!args.TryTransform(_reversed, out var t)) return;
                T[,] tmp = null;
                _baseRes.Resample(t, ref tmp);
                // For each source cell matched to a target cell, the warp callback copies that
                // cell's value for every band in one pass.
                RasterOperations.Warp(t.Raster, args.Raster, _reversed, (srcPx, dstPx) =>
                {
                    for (int i = 0; i < pfCount; i++)
                        tmpOutData[i, dstPx] = tmp[i, srcPx];
                });
            }
        }

        internal partial class TransformedBandedRasterizer<T> : TransformedBandedResampler<T>, IBandedRaster<T>
            where T : struct
        {
            /// <summary>
            /// Keeps the base as a raster so its definition is available; resampling itself goes
            /// through the base class.
            /// </summary>
            private readonly IBandedRaster<T> _baseRes;
            public RasterDefinition RasterDefinition { get; }
            public TransformedBandedRasterizer(IBandedRaster<T> baseRes, ISpatialTransformer transformer) : base(
                baseRes, transformer)
            {
                _baseRes = baseRes;
                // Moves the base raster's definition forward into the target space, matching the
                // transformed ValidExtent set in the base constructor.
                RasterDefinition = _baseRes.RasterDefinition.Transform(transformer);
            }
        }
    }
}
