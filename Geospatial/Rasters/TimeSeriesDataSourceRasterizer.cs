/*
 * Adds time lookup on top of the banded data source wrapper: each timestep is one profile, found
 * by searching the source's times. A point sample across all profiles becomes a time series.
 */
using Geospatial.Vectors;
using Geospatial.PairedData;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.Rasters
{
    internal class TimeSeriesDataSourceRasterizer : DataSourceRasterizer<float>, ITimeSeriesRaster<float>
    {
        private readonly ITimeSeriesRasterDataSource<float> _ds;

        /// <summary>
        /// A new list is built from the source's times each time this property is read.
        /// </summary>
        public IReadOnlyList<DateTime> Times => _ds.Times.ToList();
        public bool CanInterpolateTimesteps => false; //Not yet

        public TimeSeriesDataSourceRasterizer(ITimeSeriesRasterDataSource<float> dataSource) : base(dataSource)
        {
            _ds = dataSource;
        }
        public void Resample(ResampleArgs args, DateTime time, ref float[] outData)
        {
            if (this.CanInterpolateTimesteps)
                throw new NotSupportedException();

            int index = Utility.MathHelpers.BinarySearch(Times, time);

            // A non-negative search result is used directly as the profile index; any other result
            // throws.
            if (index >= 0)
                base.Resample(args, index, ref outData);
            else
                throw new ArgumentException("Given timestep is not a discrete index, and we cannot interpolate.");
        }
        public TimeSeries SamplePointTimeSeries(Point pt)
        {
            float[] data = IBandedResamplerExtensions.SamplePoint(this, pt);
            // The sampled values are paired with Times in order and widened to double.
            return new TimeSeries(this.Times, data.Select(f => (double)f));
        }
    }
}
