using System;
using System.Collections.Generic;
using Geospatial.Rasters.Processing;
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility;
using Utility.DataStructures;
using Utility.Units;
using System.Threading;
using Parallel = Utility.Parallel;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A rate raster series. The band at Times[i] holds the rate over (Times[i-1], Times[i]], in
    /// units per TimeDenominator.
    /// </summary>
    public class AccumulatedRaster: RasterTimeSeries, IAccumulatedRasterizer<float>
    {
        #region Fields
        protected ThreadLocal<float[]> _rasterSizedBuffer;
        #endregion Fields

        #region Properties
        public Time TimeDenominator { get; }
        public bool HasDiscreteTimesteps => true;
        public TimeSeriesDataType NativeDataType => TimeSeriesDataType.Rate;
        #endregion Properties

        #region Constructor
        public AccumulatedRaster(RasterDefinition raster, 
                                 IList<DateTime> timesteps, 
                                 IList<Any<float[]>> rates,
                                 Time rateTimeDenominator ) : base(raster, timesteps, rates)
        {
            TimeDenominator = rateTimeDenominator;
            // This is one scratch grid per thread. Concurrent calls on different threads never
            // share it, but every call must clear it first.
            _rasterSizedBuffer = new ThreadLocal<float[]>(() => new float[raster.CellCount]);
        }



        /// <summary>
        /// A factory method to build a new instance of an AccumulatedRaster where the
        /// raw data provided is period cumulative, where each new observation is the accumulation 
        /// from the last time step: [T0, T1, T2] where T1 has accumulated from T0, but then moved
        /// to 0 for the sake of T2 continuing to accumulate.
        /// 
        /// The Data is "defined" to be at the end of the period, however, so time zero should be populated
        /// with a NoData grid.
        /// </summary>
        public static AccumulatedRaster FromPeriodCumulativeData(RasterDefinition raster, 
                                 IList<DateTime> timesteps, 
                                 IList<Any<float[]>> perCumData,
                                 Time desiredTimeUnits)
        {
            // The NoData grid for band 0 is built only when first needed, and the same array is
            // returned each time.
            Lazy<float[]> lazyNoData = new Lazy<float[]>(() =>
            {
                float[] retn = new float[raster.CellCount];
                Utility.Buffers.ArraySetAll(retn, (float)-9999);
                return retn;
            });

            //a JITList will perform the transformation from the perCumData to the desired
            //rates, and cache results as the AccumulatedRaster indexer
            //touches on certain time series.
            JITList<Any<float[]>> jitTransformedData = new JITList<Any<float[]>>(perCumData.Count,
                                                                             doElementCaching: true,
                                                                             resolver: (int i) =>
                                                                             {
                                                                                 if (i < 0) throw new ArgumentOutOfRangeException();
                                                                                 // Band 0 has no earlier timestep, so it has no
                                                                                 // period to turn into a rate.
                                                                                 if (i == 0) return lazyNoData.Value;

                                                                                 float[] buf = perCumData[i].Value;

                                                                                 //each period value is divided by the length of its
                                                                                 //period to turn it into a rate in the desired time units
                                                                                 double tickFactor = desiredTimeUnits.Ticks;
                                                                                 DateTime now = timesteps[i - 1];
                                                                                 DateTime next = timesteps[i];
                                                                                 // This is the period length in desired units. For
                                                                                 // example, six hours apart with hours as units gives
                                                                                 // 6, so a raw 12 becomes a rate of 2.
                                                                                 double deltaTime = (next - now).Ticks / tickFactor;

                                                                                 float[] retn = new float[buf.Length];
                                                                                 Parallel.SmartFor(buf.Length, (start, end) =>
                                                                                 {
                                                                                     // The chunk's end index is inclusive.
                                                                                     for (int j = start; j <= end; j++)
                                                                                     {
                                                                                         float raw = buf[j];
                                                                                         // NoData passes through as is, so it is never
                                                                                         // divided into a rate.
                                                                                         if(raw == -9999)
                                                                                         {
                                                                                             retn[j] = raw;
                                                                                         }
                                                                                         else
                                                                                         {
                                                                                             retn[j] = (float)(raw / deltaTime);
                                                                                         }
                                                                                     }
                                                                                 }, 4000);

                                                                                 return retn;
                                                                             });
            // Bands are converted on first access and cached by the JITList, so each one is
            // converted at most once.
            return new AccumulatedRaster(raster, timesteps, jitTransformedData, desiredTimeUnits);
        }
        
        #endregion Constructor

        #region Implementation of IAccumulatedRasterizer
        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] outData)
        {
            if (!Clip(ref start, ref end))
            {
                // If Clip reports no usable window, the output is only sized and filled with
                // -9999, and nothing is accumulated.
                args.EnsureBuffer(ref outData, -9999);
                return;
            }

            float[] buf = _rasterSizedBuffer.Value;
            // The thread's buffer holds the previous call's sums, so it must be zeroed before
            // accumulating.
            Utility.Buffers.ArraySetAll(buf, 0);

            //note: no need to fully dig into the timesteps here - this guy is for raster
            //result up-sampling

            //this gets the "bounding timesteps" as they are in the time array.
            //if at the start or end, then the ratios (hStart and hEnd, respectively)
            //are already computed for us.

            //first, we get the timestep array indices that "wrap" for the start time
            int iStart;
            float hStart;
            int iStart_exact;
            float hStart_exact;
            TimestepRatios(start, out iStart, out hStart, out iStart_exact, out hStart_exact);

            //now, do the same for the end timestep
            int iEnd;
            float hEnd;
            int iEnd_exact;
            float hEnd_exact;
            TimestepRatios(end, out iEnd, out hEnd, out iEnd_exact, out hEnd_exact);

            //now, loop on the grids between those time steps and start summing together the 
            //"slices" between from [start, end] that are covered 
            int loopStart, loopEnd;
            float startRatio, endRatio;
            // A value of -1 from the _exact output means the time does not land on that case, so
            // the loop starts at the following bucket.
            if (iStart_exact != -1)
            {
                loopStart = iStart_exact;
                startRatio = hStart;
            }
            else
            {
                loopStart = iStart + 1;
                startRatio = 1f;
            }

            if (iEnd_exact != -1)
            {
                loopEnd = iEnd_exact;
                endRatio = hEnd_exact;
            }
            else
            {
                loopEnd = iEnd;
                endRatio = 1f;
            }

            //we need to do this if we are inside of of a raster step
            if (loopStart == loopEnd)
            {
                TimeSpan bucketSpan = this.Times[loopStart] - this.Times[loopStart - 1];
                TimeSpan requestSpan = end - start;
                startRatio = (float)(requestSpan.TotalHours / bucketSpan.TotalHours);
                // Both ratios are equal because the single bucket is scaled once, through the
                // loopStart branch.
                endRatio = startRatio;
            }

            //convert the denominator time unit to ticks since we should use ticks as our distance
            //measurement for differential time unit conversions
            double denominatorTicks = TimeDenominator.Ticks;
            for (int i = loopStart; i <= loopEnd; i++)
            {
                float[] band = this._data[i].Value;
                DateTime tStart = Times[i - 1];
                DateTime tEnd = Times[i];
                double deltaTime = (tEnd - tStart).Ticks / denominatorTicks;

                //we may have begun mid-bucket, so we need to apply only the unsampled ratio to the start bucket
                if (i == loopStart)
                {
                    deltaTime *= startRatio;
                }
                else if (i == loopEnd)
                {
                    deltaTime *= endRatio;
                }

                // Each cell index falls in exactly one chunk, so no two chunks add into the same
                // cell.
                Parallel.SmartFor(this.RasterDefinition.CellCount, (int pxStart, int pxEnd) =>
                {
                    for (int j = pxStart; j <= pxEnd; j++)
                    {
                        float raster_val = band[j];

                        //we must also pay attention to noData vals
                        if (raster_val != -9999)
                        {
                            buf[j] += (float)(raster_val * deltaTime);
                        }
                    }
                }, 4000);
            }


            // Cloned so that turning off InitializeBufferToNoData leaves the caller's args
            // unchanged.
            ResampleArgs subArgs = args.Clone();
            subArgs.InitializeBufferToNoData = false;
            RasterOperations.Resample(this.RasterDefinition, buf, subArgs, ref outData);
        }

        public void ResampleRates(ResampleArgs args, DateTime dt, ref float[] outData)
        {
            base.Resample(args, dt, ref outData);
        }
        #endregion Implementation of IAccumulatedRasterizer

        #region Accumulation
        public RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            // The matrix is indexed [time, point]. With a single point, the value at each time is
            // in column 0.
            float[,] matrix = base.SamplePoints(new Point[] { pt });

            double[] times = new double[Times.Count];
            for (int i = 0; i < Times.Count; i++)
            {
                times[i] = matrix[i, 0];
            }

            // ApplyPointToPreviousSegment matches the convention that a band covers the interval
            // ending at its timestep.
            return new RateTimeSeries(Times, times, this.TimeDenominator, InterpolationMethod.ApplyPointToPreviousSegment);
        }
        #endregion Accumulation
    }
}
