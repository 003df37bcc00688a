/*
 * Presents several time series resamplers as one series whose timesteps are all the inputs'
 * timesteps, sorted by time. The constructor builds a table that maps each merged profile index to
 * its source resampler and that source's own index. Both Resample overloads look up that table and
 * delegate to a single input, so values are not blended across inputs. Parallel resampling is
 * allowed only when every input allows it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Rtree = Geospatial.Trees.StrTree;
using Utility;

namespace Geospatial.Rasters
{
	public class MergedTimeSeriesResampler<T> : ITimeSeriesResampler<T> where T:struct
	{
		/// <inheritdoc/>
		public Extent ValidExtent { get; }


		/// <inheritdoc/>
		public T? NoDataValue { get; }


		public IReadOnlyList<DateTime> Times {get;}

		/// <summary>
		/// Sorted by time: Item1 is the source resampler, Item2 the timestep, Item3 the index
		/// inside that source.
		/// </summary>
		protected readonly Tuple<ITimeSeriesResampler<T>, DateTime, int>[] _timestepMap;

		public MergedTimeSeriesResampler(IList<ITimeSeriesResampler<T>> inputs)
		{
			if(inputs == null)
			{
				throw new ArgumentNullException();
			}

			if(inputs.Count == 0)
			{
				return;
			}

			ValidExtent = Extent.Union(inputs.Select(i => i.ValidExtent));
			NoDataValue = inputs.First().NoDataValue;

			List<Tuple<ITimeSeriesResampler<T>, DateTime, int>> dts = new List<Tuple<ITimeSeriesResampler<T>, DateTime, int>>();
			for (var i = 0; i < inputs.Count; i++)
			{
				ITimeSeriesResampler<T> input = inputs[i];
				for(var j = 0; j < input.ProfileCount; j++)
				{
					dts.Add(Tuple.Create(input, input.Times[j], j));
				}
			}

			// OrderBy is a stable sort, so equal times keep input order. For example, inputs with
			// times {t1, t3} and {t2} give t1→(input 0, 0), t2→(input 1, 0), t3→(input 0, 1).
			_timestepMap = dts.OrderBy(tup => tup.Item2).ToArray();
			Times = _timestepMap.Select(tup => tup.Item2).ToList().AsReadOnly();

			CanResampleInParallel = inputs.All(input => input.CanResampleInParallel);
		}

		/// <inheritdoc/>
		public bool CanInterpolateTimesteps => false;

		/// <inheritdoc/>
		public bool CanResampleInParallel { get; }

		/// <inheritdoc/>
		public int ProfileCount => Times.Count;

		/// <inheritdoc/>
		public void Resample(ResampleArgs args, DateTime time, ref T[] outData)
		{
			// Only an exact stored time is served; a negative index leads to the exception.
			int idx = Utility.MathHelpers.BinarySearch(Times, time);
			if(idx < 0)
			{
				throw new ArgumentException("No timestep interpolation allowed.");
			}
			this.Resample(args, idx, ref outData);
		}

		public void Resample(ResampleArgs args, int profileIndex, ref T[] outData)
		{
			var result = _timestepMap[profileIndex];
			var resampler = result.Item1;
			resampler.Resample(args, result.Item3, ref outData);
		}

		public T[,] SamplePoints(IList<Point> points)
		{
			throw new NotImplementedException();
		}

		public T[] SamplePoints(IList<Point> points, int profileIndex)
		{
			throw new NotImplementedException();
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
