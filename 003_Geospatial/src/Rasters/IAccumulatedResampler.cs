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
        void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref T[] outData);

        void ResampleRates(ResampleArgs args, DateTime time, ref T[] outData); // does not scale...blindly applies timeDenominator even if data were rate to begin with...can get confusing if user doesn't check which data type is native for this resampler

        RateTimeSeries SampleRateTimeSeries(Point pt);
    }
}
