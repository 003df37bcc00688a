/*
 * Turns a banded resampler into a time series by pairing its bands, in order, with a supplied list
 * of timesteps. Profile index and band index are the same number, so reads by index pass straight
 * to the band source. Reads by time first find the time's position in the list. Extent, no-data
 * value and parallel support come from the band source.
 */
using System;
using System.Collections.Generic;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility.Extensions;

namespace Geospatial.Rasters
{
	/// <summary>
	/// A time series resampler which was derived from a banded resampler.  That is, the	specific time for a
	/// particular profile number is predefined.
	/// </summary>
	/// <typeparam name="T"></typeparam>
	internal class VirtualTimeSeriesResampler<T> : ITimeSeriesResampler<T> where T : struct
	{
		private readonly IBandedResampler<T> _banded;

		public bool CanInterpolateTimesteps => false;

		public int ProfileCount => Times.Count;

		public Extent ValidExtent => _banded.ValidExtent;

		public T? NoDataValue => _banded.NoDataValue;

		public IReadOnlyList<DateTime> Times { get; }

		public bool CanResampleInParallel => _banded.CanResampleInParallel;

		public VirtualTimeSeriesResampler(IBandedResampler<T> banded, IList<DateTime> timesteps)
		{
			_banded = banded;
			// Times is searched with a binary search, so lookups by time assume the list is in
			// ascending order.
			Times = timesteps.AsReadOnly();
		}

		public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
		{
			// Only exact stored times are served; a time between steps gives a negative index and
			// throws.
			int idx = Utility.MathHelpers.BinarySearch(this.Times, time);
			if (idx < 0)
			{
				throw new Exception("Cannot interpolate timesteps on this object.");
			}

			_banded.Resample(args, idx, ref outData);
		}

		public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
		{
			// The index goes to the band source unchanged, with no check against Times.
			_banded.Resample(args, profileIndex, ref outData);
		}

		public T[,] SamplePoints(IList<Point> points)
		{
			return _banded.SamplePoints(points);
		}

		public T[] SamplePoints(IList<Point> points, int profileIndex)
		{
			return _banded.SamplePoints(points, profileIndex);
		}

		public TimeSeries SamplePointTimeSeries(Point pt)
		{
			throw new NotImplementedException();
		}
		public void Resample(ResampleArgs args, ref T[,] outData)
		{
			throw new NotImplementedException();
		}
	}
}
