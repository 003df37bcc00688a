using Geospatial.PairedData;
using Geospatial.Vectors;
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.Memory;

namespace Geospatial.Rasters;
/// <summary>
/// Band n of the underlying data is the timestep Times[n].
/// </summary>
internal class TimeSeriesDataSourceRasterizer<T> : BandedDataSourceRasterizer<T>, ITimeSeriesRaster<T>
    where T : unmanaged, IEquatable<T>
{
    private readonly ITimeSeriesRasterProvider<T> _ds;


    /// <summary>
    /// Subscriptions are ignored, so this event never fires.
    /// </summary>
    public event TimestepAddedEvent TimestepAdded // cannot add timesteps to this rasterizer retroactively
    {
        add { }
        remove { }
    }

    #region ITimestep

    public IReadOnlyList<DateTime> Times => _ds.Times;
    public bool CanInterpolateTimesteps => false; // not supported for now

    #endregion

    public TimeSeriesDataSourceRasterizer(ITimeSeriesRasterProvider<T> dataSource) : base(dataSource)
    {
        _ds = dataSource;
    }

    public void Resample(ResampleArgs args, DateTime time, Memory<T> outData, ResampleCache cache = null)
    {
        if (CanInterpolateTimesteps)
            throw new NotImplementedException();
        else
        {
            // Times must be sorted for the binary search. Only an exact timestep matches; a time
            // between steps throws.
            int idx = MathHelpers.BinarySearch(Times, time);
            if (idx >= 0)
            {
                base.Resample(args, idx, outData, cache);
            }
            else
                throw new ArgumentException("Given timestep is not a discrete index, and we cannot interpolate.");
        }
    }

    public TimeSeries SamplePointTimeSeries(Point pt)
    {
        // Only float and double rasters produce a series; float values are widened to double.
        if (this is IMultiBandResampler<float> fltres)
        {
            var res = fltres.SamplePoint(pt);
            return new TimeSeries(Times, res.Select(f => (double)f));
        }
        else if (this is IMultiBandResampler<double> dblres)
        {
            var res = dblres.SamplePoint(pt);
            return new TimeSeries(Times, res);
        }
        throw new NotImplementedException();
    }
}
