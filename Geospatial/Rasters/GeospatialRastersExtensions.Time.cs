using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using Utility.Units;
using Utility;

namespace Geospatial.Rasters
{
    public static class ITimeSeriesExtensions
    {
		/// <summary>
		/// Returns a TimeSeriesAccumulatorF over the resampler; dataType and timeUnits are passed
		/// to it unchanged.
		/// </summary>
		public static IAccumulatedResampler<float> AsAccumulatedResampler(this ITimeSeriesResampler<float> resampler, TimeSeriesDataType dataType, Time timeUnits)
		{
			return new TimeSeriesAccumulatorF(resampler, dataType, timeUnits);
		}

		public static IAccumulatedRasterizer<float> AsAccumulatedRasterizer(this ITimeSeriesRaster<float> resampler, TimeSeriesDataType dataType, Time timeUnits)
		{
			return new TimeSeriesRasterAccumulatorF(resampler, dataType, timeUnits);
		}

		/// <summary>
		/// Either transformer may be null, and the wrapper skips a null one, so passing both null
		/// gives a pass-through.
		/// </summary>
		public static ITimeSeriesResampler<float> WithTransformer(this ITimeSeriesResampler<float> resampler,
            ISpatialTransformer spatialTransformer, IValueTransformer<float> valueTransformer)
        {
            return new TransformedTimeSeriesResampler(resampler, spatialTransformer, valueTransformer);
        }

        public static ITimeSeriesRaster<float> WithTransformer_Raster(this ITimeSeriesRaster<float> resampler,
            ISpatialTransformer spatialTransformer, IValueTransformer<float> valueTransformer)
        {
            return new TransformedTimeSeriesRasterizer(resampler, spatialTransformer, valueTransformer);
        }

        /// <summary>
        /// Gets a new array filled with resampling results. This allocates the correct size to hold the result and
        /// calls <see cref="ITimeSeriesResampler{T}.Resample(ResampleArgs, DateTime, ref T[])"/>.
        /// </summary>
        public static T[] Resample<T>(this ITimeSeriesResampler<T> resampler, ResampleArgs args, DateTime dt) where T : struct
        {
            // Starts as null so the resampler allocates an array sized for args.
            T[] temp = null;
            resampler.Resample(args, dt, ref temp);
            return temp;
        }

		/// <summary>
		/// The given definition becomes the intermediate grid that every Resample call on the
		/// result goes through.
		/// </summary>
		public static ITimeSeriesRaster<T> AsTimeSeriesRaster<T>(this ITimeSeriesResampler<T> resampler, RasterDefinition raster) where T : struct, IEquatable<T>
		{
			return new TimeSeriesRasterizer<T>(resampler, raster);
		}

		/// <summary>
		/// Gets data for a particular profile over the whole raster definition by calling
		/// <see cref="IBandedResampler{T}.Resample(ResampleArgs, int, ref T[])"/>
		/// </summary>
		/// <param name="pfIdx">Index of the profile to return. </param>
		public static void GetProfile<T>(this ITimeSeriesRaster<T> resampler, int pfIdx, ref T[] outData) where T : struct
		{
			// Targets the whole raster definition. The cast throws InvalidCastException unless the
			// raster also implements IBandedResampler<T>.
			var args = new ResampleArgs(resampler.RasterDefinition);
			((IBandedResampler<T>)resampler).Resample(args, pfIdx, ref outData);
		}
    }
}
