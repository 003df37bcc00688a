/*
 * Pins a time series resampler to a fixed raster grid. Every read by time is first made on cells
 * of that grid and then resampled onto the caller's grid. Times, no-data value and parallel
 * support pass through from the wrapped resampler, while the valid extent becomes the grid's own
 * extent. Whole-profile reads request the fixed grid itself, and point sampling goes straight to
 * the wrapped source.
 */
using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Rtree = Geospatial.Trees.StrTree;
using Utility;

namespace Geospatial.Rasters
{
	/// <summary>
	/// Given an ITimeSeriesResampler, produces a TimeSeriesRasterizer
	/// </summary>
	internal class TimeSeriesRasterizer<T> : ITimeSeriesRaster<T> where T: struct,IEquatable<T>
	{
		private readonly ITimeSeriesResampler<T> _resampler;

		public int ProfileCount => Times.Count;


		/// <inheritdoc/>
		public RasterDefinition RasterDefinition { get; }


		public Extent ValidExtent => this.RasterDefinition.Extent;


		public T? NoDataValue => _resampler.NoDataValue;


		public bool CanInterpolateTimesteps => true;

		public IReadOnlyList<DateTime> Times => _resampler.Times;

		public bool CanResampleInParallel => _resampler.CanResampleInParallel;

		public TimeSeriesRasterizer(ITimeSeriesResampler<T> resampler, RasterDefinition raster)
		{
			_resampler = resampler;
			RasterDefinition = raster;
		}

		public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
		{
			// Takes the block of grid cells touching any part of the requested extent, so edge
			// pixels only partly inside still get values for the final resample.
			var range = this.RasterDefinition.GetPixelRange(args.Raster.Extent, PixelRangeOptions.PartialPixelCovered);
			var intermediateRaster = this.RasterDefinition.GetRegisteredRaster(range);
			T[] buf = new T[intermediateRaster.CellCount];
			// The source is asked for exactly the registered sub-grid, so buf is sized to its cell
			// count in advance.
			_resampler.Resample(new ResampleArgs(intermediateRaster, args.Mode), time, ref buf);
			var mtr = MemoryRaster<T>.FromBuffer(intermediateRaster, buf);
			// The second step maps the grid-cell values onto args.Raster using args.Mode. This
			// means raster reads sample the wrapped source only at this grid's cells.
			mtr.Resample(args, ref outData);
			return;
		}

		public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
		{
			this.Resample(args, this.Times[profileIndex], ref outData);
		}

		public T[,] SamplePoints(IList<Point> points)
		{
			return (_resampler as IBandedResampler<T>).SamplePoints(points);
		}

		public T[] SamplePoints(IList<Point> points, int profileIndex)
		{
			return (_resampler as IBandedResampler<T>).SamplePoints(points, profileIndex);
		}

		public TimeSeries SamplePointTimeSeries(Point pt)
		{
			return _resampler.SamplePointTimeSeries(pt);
		}

		public void GetProfile(int profileIndex, ref T[] outData)
		{
			var args = new ResampleArgs(this.RasterDefinition);
			this.Resample(args, this.Times[profileIndex], ref outData);
		}
		public void Resample(ResampleArgs args, ref T[,] outData)
		{
			throw new NotImplementedException();
		}
	}
}
