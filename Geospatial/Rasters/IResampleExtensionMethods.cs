/*
 * Extension methods that adapt an IResample<T> to other shapes. They offer a raster view on a
 * chosen grid, single-point sampling, and resample calls that return arrays. They also wrap a
 * resampler with a spatial or value transformer or clip it to an extent. The Resample overloads
 * differ only in who supplies the output array: the resampler, or the caller with a size check
 * first.
 */
using System;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    public static class IResampleExtensionMethods
    {
        public static IRaster<T> AsRaster<T>(this IResample<T> resample, RasterDefinition rasterDef) where T: struct
        {
            return new VirtualIRaster<T>(resample, rasterDef);
        }

        /// <summary>
        /// The grid covers the resampler's ValidExtent at the given cell size.
        /// </summary>
        public static IRaster<T> AsRaster<T>(this IResample<T> resample, double cellSize) where T : struct
        {
            var rdef = new RasterDefinition(resample.ValidExtent, cellSize);
            return new VirtualIRaster<T>(resample, rdef);
        }


        // If backing data isn't in memory, this may be expensive.
        // In general, never sample a point unless you plan to sample 
        //  around it, because we might need to reuse buffers (Grid) or do a full read (TiledRaster).
        // Consider the use cases when designing new classes, however.
        public static T SamplePoint<T>(this IResample<T> res, Point p) where T : struct 
            => res.SamplePoints(new[] { p })[0];

        #region Virtual Raster
        /// <summary>
        /// A raster view over a resampler. It stores the given RasterDefinition and forwards every
        /// sampling call to _res.
        /// </summary>
        internal class VirtualIRaster<T> : IRaster<T> where T : struct
        {
            private readonly IResample<T> _res;

            public Extent ValidExtent
                => _res.ValidExtent;

            public T? NoDataValue
                => _res.NoDataValue;
            
            /// <summary>
            /// Only reported through the IRaster interface. Resample and the point methods ignore
            /// it, so a read uses whatever grid its ResampleArgs carry.
            /// </summary>
            public RasterDefinition RasterDefinition { get; }
            
            public VirtualIRaster(IResample<T> res, RasterDefinition rdef)
            {
                _res = res;
                RasterDefinition = rdef;
            }

            public void Resample(ResampleArgs args, ref T[] outData)
            {
                _res.Resample(args, ref outData);
            }

            public T SamplePoint(Point point)
            {
                return _res.SamplePoint(point);
            }

            public T[] SamplePoints(System.Collections.Generic.IList<Point> points)
            {
                return _res.SamplePoints(points);
            }
        }
        #endregion
        
        #region Resample(ResampleArgs) extensions
        public static T[] Resample<T>(this IResample<T> resampler, ResampleArgs args) where T : struct
        {
            // Starts from null, so the returned array is whatever the resampler assigns through
            // the ref parameter.
            T[] ret = null;
            resampler.Resample(args, ref ret);
            return ret;
        }

        public static T[] Resample<T>(this IResample<T> resampler, RasterDefinition raster) where T : struct
            => Resample(resampler, new ResampleArgs(raster));

        public static void Resample<T>(this IResample<T> resampler, ResampleArgs args, T[] buf) where T : struct
        {
            // The size is checked up front because the ref points only at the local parameter. The
            // resampler must fill this array in place, since any array it assigned instead would
            // not reach the caller.
            if (args.Raster.IsCorrectSize(buf))
            {
                resampler.Resample(args, ref buf);
            }
            else
            {
                throw new ArgumentException("buf is not the correct size.");
            }
        }
        #endregion

        #region Transformer
        /// <summary>
        /// For IResample&lt;float&gt;, this non-generic overload wins over the generic one below
        /// because C# prefers a non-generic method when both match equally. Float data therefore
        /// gets TransformedResampler rather than TransformedResampler&lt;float&gt;.
        /// </summary>
        public static IResample<float> WithTransformer(this IResample<float> ts, ISpatialTransformer transformer)
        {
            return new TransformedResampler(ts, transformer);
        }

        public static IResample<T> WithTransformer<T>(this IResample<T> res, ISpatialTransformer transformer) where T : unmanaged, IEquatable<T>
        {
            return new TransformedResampler<T>(res, transformer);
        }

        /// <summary>
        /// Overload chosen by the transformer's type: an IValueTransformer&lt;T&gt; selects
        /// ValueTransformedResampler&lt;T&gt; instead of the spatial wrappers.
        /// </summary>
        public static IResample<T> WithTransformer<T>(this IResample<T> res, IValueTransformer<T> transformer) where T : unmanaged, IEquatable<T>
        {
            return new ValueTransformedResampler<T>(res, transformer);
        }
        #endregion

        #region Clipping
        public static IResample<T> ClipTo<T>(this IResample<T> res, Extent validExtent) where T : unmanaged, IEquatable<T>
        {
            return new ClippedResampler<T>(res, validExtent);
        }
        #endregion
    }
}
