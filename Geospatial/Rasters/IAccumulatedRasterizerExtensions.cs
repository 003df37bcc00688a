using Geospatial.PairedData;
using Geospatial.Rasters.Processing;
using Geospatial.Rasterizers;
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    public static class IAccumulatedRasterizerExtensions
    {
        #region Extensions to Accumulation
        public static T[] ResampleTotalAccumulated<T>(this IAccumulatedRasterizer<T> ts) where T: struct
        {
            ResampleArgs args = new ResampleArgs(ts.RasterDefinition);
            // The full DateTime range stands for the whole series.
            return ts.ResampleAccumulated(args, DateTime.MinValue, DateTime.MaxValue);
        }

        public static void ResampleAccumulated<T>(this IAccumulatedRasterizer<T> ts, 
                                                  int startProfile, 
                                                  int endProfile, 
                                                  ref T[] outData) where T: struct
        {
            ResampleArgs args = new ResampleArgs(ts.RasterDefinition);
            // Profiles are indices into Times. The amount runs from Times[startProfile] to
            // Times[endProfile].
            ts.ResampleAccumulated(args, startProfile, endProfile, ref outData);
        }

        public static void ResampleRates<T>(this IAccumulatedRasterizer<T> ts,
                                            int profile,
                                            ref T[] outData) where T: struct
        {
            // A profile index only has a meaning when the series has discrete timesteps.
            if (!ts.HasDiscreteTimesteps) throw new System.ArgumentException("Provided IAccumulatedRasterizer does not have discrete timesteps.");
            ResampleArgs args = new ResampleArgs(ts.RasterDefinition);
            ts.ResampleRates(args, ts.Times[profile], ref outData);
        }
        #endregion Extensions to Accumulation

        #region Aggregation
        public static double Aggregate(this IAccumulatedRasterizer<float> ts, DateTime start, DateTime end)
        {
            // Total volume over the rasterizer's own grid.
            return IAccumulatedResamplerExtensions.Aggregate(ts, ts.RasterDefinition, start, end);
        }

        public static double Aggregate(this IAccumulatedRasterizer<float> ts)
        {
            return Aggregate(ts, DateTime.MinValue, DateTime.MaxValue);
        }
        #endregion Aggregation

        #region Return Replacement
        /// <summary>
        /// Provides a way to sample your underlying time series in a non-accumulated manner
        /// (that is, at each time step). There are three modes available - two that produce
        /// "rates" which do not have to be the source's native rate type, and one that will 
        /// produce non-accumulated times - that is, the native nature of the source. If the source
        /// is Rate Native, You'll get those back...if they are amount native, you'll get Amounts.
        /// </summary>
        /// <param name="desiredWriteType">The type of data to sample: Amount - typically used
        /// for NetCDF IO, sums up to time t, Delta - Amount(t) - Amount(t-1). At t == 0, values
        /// are 0, and Rate - gives Amount(t) - Amount(t-1) / dt - where dt is in Days since timesteps
        /// are DateTimes</param>
        /// <param name="bandAction">An action that returns the Time's Index and Data</param>
        public static void SampleAsDataType<T>(this IAccumulatedRasterizer<T> rasterizer, 
                                               TimeSeriesDataType desiredWriteType, 
                                               Action<int, T[]> bandAction,
                                               ParallelizationIntent intent = ParallelizationIntent.Default) where T: struct
        {
            if (!rasterizer.HasDiscreteTimesteps) throw new NotSupportedException("rasterizer must have discrete timesteps.");

            // Only Amount to Delta and Delta to Amount are converted specially. Every other
            // pairing uses the generic loop below.
            if (rasterizer.NativeDataType == TimeSeriesDataType.Amount)
            {
                if (desiredWriteType == TimeSeriesDataType.Delta)
                {
                    if (typeof(T) == typeof(float))
                    {
                        // The typeof check guarantees this cast and the `as T[]` in the callback
                        // both succeed.
                        var f = rasterizer as IAccumulatedRasterizer<float>;
                        SampleAsDataType_AmountToDelta(f, (i, data) =>
                        {
                            bandAction(i, data as T[]);
                        }, intent);
                        return;
                    }
                    else if (typeof(T) == typeof(double))
                    {
                        var d = rasterizer as IAccumulatedRasterizer<double>;
                        SampleAsDataType_AmountToDelta(d, (i, data) =>
                        {
                            bandAction(i, data as T[]);
                        });
                        return;
                    }
                }
            }
            //Note we cannot support a rate delta because rates are not a function of each other
            else if (rasterizer.NativeDataType == TimeSeriesDataType.Delta)
            {
                if (desiredWriteType == TimeSeriesDataType.Amount)
                {
                    if (typeof(T) == typeof(float))
                    {
                        var f = rasterizer as IAccumulatedRasterizer<float>;
                        SampleAsDataType_DeltaToAmount(f, (i, data) =>
                        {
                            bandAction(i, data as T[]);
                        });
                        return;
                    }
                    else if (typeof(T) == typeof(double))
                    {
                        var d = rasterizer as IAccumulatedRasterizer<double>;
                        SampleAsDataType_DeltaToAmount(d, (i, data) =>
                        {
                            bandAction(i, data as T[]);
                        });
                        return;
                    }
                }
            }

            //Getting here means that the conversion type wasn't in
            //the list - we'll simply call the data

            int count = rasterizer.Times.Count;

            //allocate a buffer for the data, but will allow the 
            //resamplables to allocate it if there is some magic to
            //help them go faster
            int size = System.Runtime.InteropServices.Marshal.SizeOf<T>();

            // Left null so the first resample call allocates it. The same array is then reused and
            // handed to bandAction for every band.
            T[] buf = null;

            for (int band = 0; band < count; band++)
            {
                if (band == 0)
                {
                    //the value is always effectively 0 per-type
                    if (desiredWriteType == TimeSeriesDataType.Amount ||
                        desiredWriteType == TimeSeriesDataType.Delta)
                    {
                        // Band 0 has an empty window, so its amount and delta are zero, sized to
                        // CellCount. A Rate at band 0 still goes to ResampleRates.
                        Utility.Buffers.ArraySetAll(ref buf, default(T), rasterizer.RasterDefinition.CellCount);
                        bandAction(0, buf);
                        continue; //done, move on!
                    }
                }

                if (desiredWriteType == TimeSeriesDataType.Amount)
                {
                    // The running amount from the first timestep to this one.
                    rasterizer.ResampleAccumulated(0, band, ref buf);
                }
                else if (desiredWriteType == TimeSeriesDataType.Delta)
                {
                    // Only the step from the previous timestep to this one.
                    rasterizer.ResampleAccumulated(band - 1, band, ref buf);
                }
                else if (desiredWriteType == TimeSeriesDataType.Rate)
                {
                    rasterizer.ResampleRates(band, ref buf);
                }
                else
                {
                    throw new System.NotImplementedException();
                }

                bandAction(band, buf);
            }
        }

        private static void SampleAsDataType_AmountToDelta(IAccumulatedRasterizer<float> rasterizer, Action<int, float[]> bandAction, ParallelizationIntent intent)
        {
            int count = rasterizer.Times.Count;
            int size = rasterizer.RasterDefinition.CellCount;
            float? noData = rasterizer.NoDataValue;

            float[] accum = new float[size];
            float[] prev = new float[size];
            float[] sub = new float[size];

            // Because the same arrays are passed for every band, bandAction must copy any band it
            // keeps.
            for (int band = 0; band < count; band++)
            {
                if (band == 0)
                {
                    bandAction(0, accum);
                }
                else
                {
                    // This overwrites the buffer that held the amount two bands back, which is no
                    // longer needed.
                    rasterizer.ResampleAccumulated(0, band, ref accum);
                    Utility.Buffers.ArraySubtractAll(accum, prev, ref sub, noData, noData, noData); //delta param ignored because noData is provided

                    bandAction(band, sub);

                    // The swap keeps this band's amount in prev for the next subtraction without
                    // copying. For example, amounts 3 and then 5 give deltas 3 and then 2.
                    float[] hold = accum;
                    accum = prev;
                    prev = hold;
                }
            }
        }

        /// <summary>
        /// Double version of the loop above. The same reuse and swap rules apply.
        /// </summary>
        private static void SampleAsDataType_AmountToDelta(IAccumulatedRasterizer<double> rasterizer, Action<int, double[]> bandAction)
        {
            int count = rasterizer.Times.Count;
            int size = rasterizer.RasterDefinition.CellCount;
            double? noData = rasterizer.NoDataValue;

            double[] accum = new double[size];
            double[] prev = new double[size];
            double[] sub = new double[size];

            for (int band = 0; band < count; band++)
            {
                if (band == 0)
                {
                    bandAction(0, accum);
                }
                else
                {
                    rasterizer.ResampleAccumulated(0, band, ref accum);
                    Utility.Buffers.ArraySubtractAll(accum, prev, ref sub, noData, noData, noData); //delta param ignored because noData is provided

                    bandAction(band, sub);

                    double[] hold = accum;
                    accum = prev;
                    prev = hold;
                }
            }
        }

        private static void SampleAsDataType_DeltaToAmount(IAccumulatedRasterizer<float> rasterizer, Action<int, float[]> bandAction)
        {
            int count = rasterizer.Times.Count;
            int size = rasterizer.RasterDefinition.CellCount;
            float? noData = rasterizer.NoDataValue;

            float[] buf = new float[size];
            float[] accum = new float[size];

            // accum is one running total shared by all bands. A callback that changes it alters
            // every later band.
            for (int band = 0; band < count; band++)
            {
                if (band == 0)
                {
                    //send all the 0's
                    bandAction(0, accum);
                }
                else
                {
                    //load into buf, add to previously accumulated grid (accum)
                    rasterizer.ResampleAccumulated(band - 1, band, ref buf);

                    if (noData.HasValue)
                    {
                        // NoData becomes 0 so a missing step adds nothing, rather than adding
                        // -9999 to the running total.
                        Utility.Buffers.ReplaceValue<float>(buf, noData.Value, 0);
                    }

                    //add the band's values to the total accumulation and send it
                    Utility.Buffers.ArrayAddAll(buf, accum, ref accum);
                    bandAction(band, accum);
                }
            }
        }

        /// <summary>
        /// Double version of the loop above. The same NoData and reuse rules apply.
        /// </summary>
        private static void SampleAsDataType_DeltaToAmount(IAccumulatedRasterizer<double> rasterizer, Action<int, double[]> bandAction)
        {
            int count = rasterizer.Times.Count;
            int size = rasterizer.RasterDefinition.CellCount;
            double? noData = rasterizer.NoDataValue;

            double[] buf = new double[size];
            double[] accum = new double[size];

            for (int band = 0; band < count; band++)
            {
                if (band == 0)
                {
                    //send all the 0's
                    bandAction(0, accum);
                }
                else
                {
                    //load into buf, add to previously accumulated grid (accum)
                    rasterizer.ResampleAccumulated(band - 1, band, ref buf);

                    if (noData.HasValue)
                    {
                        Utility.Buffers.ReplaceValue<double>(buf, noData.Value, 0);
                    }

                    //add the band's values to the total accumulation and send it
                    Utility.Buffers.ArrayAddAll(buf, accum, ref accum);
                    bandAction(band, accum);
                }
            }
        }
        #endregion Return Replacement

        #region Dynamic Value Transformations
        public static IAccumulatedRasterizer<T> WithValueTransformer_Raster<T>(this IAccumulatedRasterizer<T> ts, IValueTransformer<T> transformer, 
                                                                 Time newTimeUnits) where T: struct
        {
            // Returns a wrapper around ts. The source itself is not modified.
            return new AccumulatedRasterizerValueTransformed<T>(ts, transformer, newTimeUnits);
        }

        #endregion Dynamic Value Transformations
    }
}
