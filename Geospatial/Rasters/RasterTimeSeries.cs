using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;

namespace Geospatial.Rasters
{

    /// <summary>
    /// One band per timestep, and Times[i] labels band i.
    /// </summary>
    public class RasterTimeSeries : BandedRaster, ITimeSeriesRaster<float>
    {
        public IReadOnlyList<DateTime> Times { get; }

        public DateTime Start => Times.FirstOrDefault();
        public DateTime End => Times.LastOrDefault();

        public bool CanInterpolateTimesteps { get; set; } = true;
        public RasterTimeSeries(RasterDefinition raster, IList<DateTime> timesteps, IList<Any<float[]>> data) : base(raster, data)
        {
            // There must be exactly one timestep per band. Times must be ascending, because Start
            // and End take the first and last entries and the lookup is a binary search.
            if (timesteps == null || timesteps.Count != data.Count)
            {
                throw new ArgumentException("Timesteps disagree with data provided.");
            }
            Times = timesteps.AsReadOnly();
        }


        public void Resample(ResampleArgs args, DateTime time, ref float[] outData)
        {
            int iA;
            float aRatio;
            int iB;
            float bRatio;
            var isValid = TimestepRatios(time, out iA, out aRatio, out iB, out bRatio);
            // A time outside Start..End gives a buffer filled only with NoData.
            if (!isValid)
            {
                args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
                return;
            }
            if (iA == -1)
            {
                var outDataLocal = _data[iB].Value;
                RasterOperations.Resample(this.RasterDefinition, outDataLocal, args, ref outData);
                return;
            }
            // The time matches a timestep exactly, so that band is resampled directly with no
            // blending.
            if (iB == -1)
            {
                var outDataLocal = _data[iA].Value;
                RasterOperations.Resample(this.RasterDefinition, outDataLocal, args, ref outData);
                return;
            }

            //Interpolate

            if (!CanInterpolateTimesteps)
            {
                args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
                return;
            }
            var inA = _data[iA].Value;
            var inB = _data[iB].Value;
            // The clone starts both intermediate buffers at NoData and leaves args unchanged for
            // the final buffer.
            var cloned = args.Clone();
            cloned.InitializeBufferToNoData = true;
            float[] outdataA = null;
            float[] outDataB = null;


            RasterOperations.Resample(this.RasterDefinition, inA, cloned, ref outdataA);
            RasterOperations.Resample(this.RasterDefinition, inB, cloned, ref outDataB);

            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            // aRatio + bRatio = 1, so each output cell is a weighted mix of the two neighboring
            // timesteps.
            RasterOperations.Interpolate(args.Raster,
                outdataA, aRatio, outDataB, bRatio, ref outData);


        }

        /// <summary>
        /// Finds the given time within 2 timesteps: aIdx and bIdx, and determines
        /// the ratio of the two timesteps to make sense of an linear interpolation, 
        /// if such option is desired.
        /// </summary>
        /// <param name="time"></param>
        /// <param name="aIdx">the index of the first timestep that contains the given time</param>
        /// <param name="aRatio">the ratio of the distance between the first timestep and the given time</param>
        /// <param name="bIdx">the index of the second timestep that contains the given time, or -1 when the time matches the first timestep exactly</param>
        /// <param name="bRatio">the ratio of the distance between the second timestep and the given time</param>
        /// <returns></returns>
        protected  bool TimestepRatios(DateTime time, out int aIdx, out float aRatio, out int bIdx, out float bRatio)
        {
            // The bounds are inclusive, so Start and End themselves are valid times.
            var outOfRange = (time < Start || time > End);

            //short circuit if time is out of range.
            if (outOfRange)
            {
                aIdx = -1;
                aRatio = 0;
                bIdx = -1;
                bRatio = 0;
                return false;
            }

            var iExact = Utility.MathHelpers.BinarySearch(Times, time);

            //produce an exact match for index A, no second timestep to interpolate with
            if (iExact >= 0)
            {
                aIdx = iExact;
                aRatio = 1f;

                bIdx = -1;
                bRatio = 0;
                return true;
            }

            //bitwise flip "~" since we picked up a negativ value from the default BinarySearch
            //this is to say that there is no exact match
            aIdx = ~iExact;
            // The complement is the first later timestep. The time lies strictly inside
            // Start..End, so aIdx >= 0 and bIdx < Times.Count.
            aIdx--;
            bIdx = aIdx + 1;

            var aTime = Times[aIdx];
            var bTime = Times[bIdx];

            // Example: a at 00:00, b at 06:00 and time 01:30 give progress 0.25, so bRatio = 0.25
            // and aRatio = 0.75. The divisor is positive because aTime < time < bTime.
            var progress = (float)((double)(time.Ticks - aTime.Ticks) / (double)(bTime.Ticks - aTime.Ticks));
            bRatio = progress;
            aRatio = 1 - progress;

            return true;

        }

        /// <summary>
        /// Contracts the arguments (start, end) to be within the start/end authority of this 
        /// series.  Provides code to short circuit whether start - end overlaps within the valid
        /// range of the timeseries at all.
        /// </summary>
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        public bool Clip(ref DateTime start, ref DateTime end)
        {
            if (start < Start) start = Start;
            if (end > End) end = End;
            // An overlap of a single instant (end == start) counts as no overlap.
            if (end <= start)
                return false;
            return true;
        }


        public TimeSeries SamplePointTimeSeries(Point pt)
        {

            var sampled = SamplePoints(new[] { pt });
            var data = new double[Times.Count];
            for (int i = 0; i < Times.Count; i++)
            {
                // Row i of the sample holds band i, which is timestep i. Column 0 is the only
                // point.
                data[i] = sampled[i, 0];
            }

            return new TimeSeries(Times, data);
        }



    }
}
