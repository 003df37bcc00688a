using System;
using Geospatial.PairedData;
using Geospatial.Rasters.Processing;
using Geospatial.Rasterizers;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility.Units;

namespace Geospatial.Rasters
{
    public static class IAccumulatedResamplerExtensions
    {
        #region Extensions to Accumulation
        public static T[] ResampleTotalAccumulated<T>(this IAccumulatedResampler<T> ts, ResampleArgs args) where T: struct
        {
            // The full DateTime range stands for the whole series.
            return ts.ResampleAccumulated<T>(args, DateTime.MinValue, DateTime.MaxValue);
        }

        /// <summary>
        /// Gets the summed area accumulation captured from start to end. 
        /// </summary>
        public static T[] ResampleAccumulated<T>(this IAccumulatedResampler<T> ts, ResampleArgs args, DateTime start, DateTime end) where T: struct
        {
            T[] retn = null;
            // ref retn starts as null, so the resampler allocates the result.
            ts.ResampleAccumulated(args, start, end, ref retn);
            return retn;
        }

        public static T[] ResampleAccumulated<T>(this IAccumulatedResampler<T> ts, ResampleArgs args, 
                                                 int startProfile, 
                                                 int endProfile) where T: struct
        {
            T[] retn = null;
            ResampleAccumulated(ts, args, startProfile, endProfile, ref retn);
            return retn;
        }

        public static void ResampleAccumulated<T>(this IAccumulatedResampler<T> ts, 
                                                  ResampleArgs args, 
                                                  int startProfile, 
                                                  int endProfile,
                                                  ref T[] outData) where T : struct
        {
            if (!ts.HasDiscreteTimesteps) throw new System.ArgumentException("Provided IAccumulatedResampler does not have discrete timesteps.");
            // Profile indices are turned into their timesteps before delegating.
            ts.ResampleAccumulated(args, ts.Times[startProfile], ts.Times[endProfile], ref outData);
        }
        #endregion Extensions to Accumulation

        #region Extensions to IAccumulatedResampler
        /// <summary>
        /// SummedAreaAccumulation typed rasters aggregated normally sum up all of the values to produce
        /// a total aggregate amount accumulated during the target time period. This can include time
        /// periods that are *before* the start time...consider the case: we have the values
        /// [0.5, 1.0, 1.5] recorded on [1/1/2013, 1/2/2013, 1/3/2013] - if we were to sum [1/4/2013, 1/6/2013] 
        /// we would get 2.5 - which is correct if you think of the values as Rates-Per-Day, and if you consider
        /// the fact that 0.5 is the amount of rain recorded on 1/1/2013. If instead, you considered the 0.5 recorded
        /// on 1/1/2013 to have occurred during [1/1/2013, 1/2/2013], at taking the aggregate sum over [1/4/2013, 1/6/2013] 
        /// is then 2.0: (1.0+1.5).
        /// </summary>
        public static double Aggregate(this IAccumulatedResampler<float> ts, RasterDefinition resampleRaster, DateTime start, DateTime end)
        {
            ResampleArgs args = new ResampleArgs(resampleRaster);

            //get summed accumulation and compute the area of each pixel
            float[] accum = ts.ResampleAccumulated(args, start, end);
            double cellArea = resampleRaster.CellArea;

            //sum the accumulated values * pixel area together 
            double retn = 0;
            for (int i = 0; i < accum.Length; i++)
            {
                retn += accum[i] * cellArea;
            }

            return retn;
        }

        public static double Aggregate(this IAccumulatedResampler<float> ts, Polygon pgon, double resampleCellSize, DateTime start, DateTime end)
        {
            // The grid spans the polygon's extent at the requested cell size. A smaller size
            // follows the boundary more closely but costs more cells.
            RasterDefinition outDef = new RasterDefinition(pgon.ComputeExtent(), resampleCellSize);
            ResampleArgs args = new ResampleArgs(outDef);

            //get summed accumulation and compute the area of each pixel
            float[] accum = ts.ResampleAccumulated(args, start, end);
            double cellArea = outDef.CellArea;

            //track the sum as we rasterize
            //sum the accumulated values * pixel area together 
            double sum = 0;
            PolygonRasterizer prOut = new PolygonRasterizer(outDef);
            // Only cells the rasterizer reports as inside the polygon are added. The callback
            // receives the cell index into accum.
            prOut.Rasterize(pgon, (int i) =>
            {
                sum += accum[i] * cellArea;
            });

            return sum;
        }
        #endregion Extensions to IAccumulatedResampler

        #region Dynamic Value Transformations
        public static IAccumulatedResampler<float> WithTransformer(this IAccumulatedResampler<float> ts, ISpatialTransformer transformer)
        {
            // Wraps ts so sample locations pass through the transformer. The source itself is not
            // modified.
            return new TransformedIAccumulatedResampler(ts, transformer);
        }

        public static IAccumulatedRasterizer<float> AsAccumulatedRasterizer(this IAccumulatedResampler<float> ts, RasterDefinition def)
        {
            // The returned rasterizer samples every cell of def when it is constructed, so the
            // cost is paid here rather than on first resample.
            return new AccumulatedRasterizerF(ts, def);
        }

        public static IAccumulatedResampler<T> WithValueTransformer<T>(this IAccumulatedResampler<T> ts, IValueTransformer<T> transformer,
                                                         Time newTimeUnits) where T: struct
        {
            return new AccumulatedResamplerValueTransformed<T>(ts, transformer, newTimeUnits);
        }
        #endregion Dynamic Value Transformations
    }
}
