/*
 * Wraps a float raster resampler over time steps and tracks one current time. TrySetTime keeps
 * that time within the resampler's first-to-last span or resets it to the DateTime.MinValue
 * marker; the CurrentTime setter stores any value unchecked. The pinned-timestep helper looks up
 * the current time's index and asks the resampler for that step's raster.
 */
using Geospatial.Rasters;
using System;
using System.Linq;
using Utility.Extensions;

namespace Geospatial.Rendering.Layers
{
	public class TimeSeriesRenderLayer : RenderLayer, ITimeSeriesRenderLayer, IRasterRenderLayer
	{
		/// <summary>
		/// Marker for no time set; TrySetTime rejects it and stores it on failure.
		/// </summary>
		public static DateTime NullTime = DateTime.MinValue;

		private DateTime _currentTime = NullTime;
		private ITimeSeriesResampler<float> _ts;

		public DateTime StartTime => _ts.Times.FirstOrDefault();
		public DateTime EndTime => _ts.Times.LastOrDefault();

		public DateTime CurrentTime { get => _currentTime; set => _currentTime = value; }

		public override Vectors.Extent ValidExtent => _ts.ValidExtent;

		/// <summary>
		/// With no times, StartTime and EndTime are both DateTime.MinValue, so the marker check
		/// alone makes this false.
		/// </summary>
		public bool CurrentTimeIsValid => _currentTime != NullTime && _currentTime >= StartTime && _currentTime <= EndTime;

		public RasterSymbology RasterSymbology { get; set; } = RasterSymbology.DefaultRasterSymbology();


		public TimeSeriesRenderLayer(ITimeSeriesResampler<float> ts)
		{
			if (ts == null)
			{
				throw new ArgumentNullException(nameof(ts));
			}

			this._ts = ts;
			Name = nameof(TimeSeriesRenderLayer);
		}

		public TimeSeriesRenderLayer(ITimeSeriesResampler<float> ts, RasterSymbology symb)
		{
			if (ts == null)
			{
				throw new ArgumentNullException(nameof(ts));
			}

			this._ts = ts;
			this.RasterSymbology = symb;
			Name = nameof(TimeSeriesRenderLayer);
		}

		private IResample<float> GetCurrentPinnedTimestep()
		{
			if (!CurrentTimeIsValid)
			{
				return null;
			}

			int index = _ts.Times.IndexOf(this.CurrentTime);

			var ts = _ts.AsResampler(index);
			return ts;
		}


		protected override bool RenderInternal(PlotRequest plot)
		{
			throw new NotImplementedException("Was previously using RasterRenderLayer code with some weird static thing");
		}

		public bool TrySetTime(DateTime dt)
		{
			// Example: with times 1 Jan to 3 Jan, 4 Jan fails and resets the current time to the
			// marker.
			if (dt < StartTime || dt > EndTime || dt == NullTime)
			{
				this.CurrentTime = NullTime;
				return false;
			}

			this.CurrentTime = dt;
			return true;
		}
	}
}
