/*
 * Adds a time axis to the banded rasterizer: each entry of Times matches the profile with the same
 * index, so a DateTime request becomes a profile index by binary search. Interpolating between
 * timesteps is not supported, so only exact times resolve. Also provides array-based forms that
 * size or allocate arrays and then call the Memory-based methods, and builds point time series for
 * float and double rasters.
 */
using Geospatial.PairedData;
using Geospatial.Vectors;
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Linq;
using Utility;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class TimeSeriesDataSourceRasterizer<T> : BandedDataSourceRasterizer<T>, ITimeSeriesRaster<T>
    where T : unmanaged, IEquatable<T>
{
    private readonly ITimeSeriesRasterProvider<T> _ds;


    /// <summary>
    /// Subscriptions are accepted and discarded, so handlers are never raised.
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
            // Binary search needs Times in ascending order; a negative index means no exact match
            // and leads to the exception below.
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
        // T is generic, so the runtime type test decides the path; any T other than float or
        // double throws.
        if (this is IMultiBandResampler<float> fltres)
        {
            var res = fltres.SamplePoint(pt);
            // Values are widened to double and paired with Times in profile order.
            return new TimeSeries(Times, res.Select(f => (double)f));
        }
        else if (this is IMultiBandResampler<double> dblres)
        {
            var res = dblres.SamplePoint(pt);
            return new TimeSeries(Times, res);
        }
        throw new NotImplementedException();
    }

    #region Array forms (IBandedRaster / ITimeSeriesResampler)

    /// <summary>
    /// Blocks are read one call at a time through the provider, so callers go one at a time.
    /// </summary>
    public bool CanResampleInParallel => false;

    public void GetProfile(int profileIndex, ref T[] outData)
    {
        var def = RasterDefinition;
        // GetRange requires the buffer length to equal the cell count exactly, so after this call
        // outData must have def.CellCount elements.
        Utility.Buffers.EnsureArraySize(ref outData, def.CellCount);
        // The whole grid as one range: a 100 by 200 grid gives rows 0 to 99, columns 0 to 199, and
        // 20000 cells.
        GetRange(new PixelRange(0, def.Rows - 1, 0, def.Cols - 1), profileIndex, outData);
    }

    public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
    {
        Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
        Resample(args, profileIndex, outData.AsMemory());
    }

    public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
    {
        Utility.Buffers.EnsureArraySize(ref outData, args.Raster.CellCount);
        Resample(args, time, outData.AsMemory());
    }

    public void Resample(ResampleArgs args, ref T[,] outData)
    {
        int n = args.Raster.CellCount;
        // A new array is made only when the shape differs: one row per profile, one column per
        // target cell.
        if (outData == null || outData.GetLength(0) != ProfileCount || outData.GetLength(1) != n)
            outData = new T[ProfileCount, n];
        // One band buffer is reused for every profile and copied into row b afterwards.
        var band = new T[n];
        for (int b = 0; b < ProfileCount; b++)
        {
            Resample(args, b, band.AsMemory());
            for (int i = 0; i < n; i++)
                outData[b, i] = band[i];
        }
    }

    public T[,] SamplePoints(IList<Point> points)
    {
        // Avoids a copy when the list is already an array.
        var pts = points as Point[] ?? points.ToArray();
        // Rows are profiles and columns are points, in input order.
        var ret = new T[ProfileCount, pts.Length];
        var vals = new T[pts.Length];
        for (int b = 0; b < ProfileCount; b++)
        {
            SamplePoints(pts, b, vals);
            for (int i = 0; i < pts.Length; i++)
                ret[b, i] = vals[i];
        }
        return ret;
    }

    public T[] SamplePoints(IList<Point> points, int profileIndex)
    {
        var pts = points as Point[] ?? points.ToArray();
        var vals = new T[pts.Length];
        SamplePoints(pts, profileIndex, vals);
        return vals;
    }

    #endregion
}
