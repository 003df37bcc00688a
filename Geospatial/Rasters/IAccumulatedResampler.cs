using System;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility;
using Utility.DataStructures;
using Utility.Units;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Resamples data that build up over time, either as totals over an interval or as rates.
    /// </summary>
    public interface IAccumulatedResampler<T> : ISurface<T>, IDiscreteTimesteps
        where T : struct
    {
        /// <summary>
        /// This is null when the data are rates.
        /// </summary>
        Time TimeDenominator { get; } // The time span equivalent to same time units as data are accumulated (null if data are rates)
        bool HasDiscreteTimesteps { get; } // Whether or not the underlying data source is composed of discrete timesteps that can change unpredictably, or is "continuous" (i.e. can be resampled to any arbitrary timestep while holding total accumulation/chagne constant)
        
        /// <summary>
        /// Results from resampling are scaled by TimeDenominator, but this type stays as the native
        /// one.
        /// </summary>
        TimeSeriesDataType NativeDataType { get; } // Gets native data type of the underlying dataset, and thus the rasterdefinition...does not change as resample returns * TimeDenominator

        /// <summary>
        /// Gives the total gathered between start and end for each output cell.
        /// </summary>
        void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref T[] outData)
        {
            // Each form is written through the other; an implementation gives at least one.
            if (outData == null || outData.Length != args.Raster.CellCount)
                outData = new T[args.Raster.CellCount];
            ResampleAccumulated(args, start, end, outData.AsMemory());
        }

        /// <summary>
        /// Memory form of ResampleAccumulated: outData holds args.Raster.CellCount cells.
        /// </summary>
        void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, Memory<T> outData)
        {
            T[] tmp = null;
            ResampleAccumulated(args, start, end, ref tmp);
            tmp.AsMemory(0, Math.Min(tmp.Length, outData.Length)).CopyTo(outData);
        }

        void ResampleRates(ResampleArgs args, DateTime time, ref T[] outData) // does not scale...blindly applies timeDenominator even if data were rate to begin with...can get confusing if user doesn't check which data type is native for this resampler
        {
            if (outData == null || outData.Length != args.Raster.CellCount)
                outData = new T[args.Raster.CellCount];
            ResampleRates(args, time, outData.AsMemory());
        }

        /// <summary>
        /// Memory form of ResampleRates: outData holds args.Raster.CellCount cells.
        /// </summary>
        void ResampleRates(ResampleArgs args, DateTime time, Memory<T> outData)
        {
            T[] tmp = null;
            ResampleRates(args, time, ref tmp);
            tmp.AsMemory(0, Math.Min(tmp.Length, outData.Length)).CopyTo(outData);
        }

        RateTimeSeries SampleRateTimeSeries(Point pt);
    }
}
