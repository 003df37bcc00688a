using System;
using System.Linq;
using Utility;

namespace Geospatial.Rendering.Charting
{
	/// <summary>
	/// Used to plot time series data with a virtual points of tsX, tsY
	/// </summary>
	public class TimeSeriesRequest : SeriesRequest, ITimeSeriesRequest
	{
		public DateTime[] Times { get; }
		public double[] YData { get; }

		/// <summary>
		/// The x label is empty and the x units are "Time". The arrays are kept by reference.
		/// </summary>
		public TimeSeriesRequest(string name, string yLabel, string yUnits, DateTime[] times, double[] yData) : base(name, "", "Time", yLabel, yUnits)
		{
			this.Times = times;
			this.YData = yData;
		}

		public TimeSeriesRequest(string name, string yLabel, string yUnits, PairedData.IDiscreteTimeSeries ts) : base(name, "", "Time", yLabel, yUnits)
		{
			// The series is copied once when the object is built.
			this.Times = ts.Times.ToArray();
			this.YData = ts.Values.ToArray();
		}
	}

	/// <summary>
	/// Lazy loading version where TS is pulled on demand,
	/// and then cached so the functor isn't re-invoked.
	/// </summary>
	public class VirtualTimeSeriesRequest : SeriesRequest, ITimeSeriesRequest
	{
		private LazyThreadsafe<PairedData.IDiscreteTimeSeries> _threadsafeTs;
		private DateTime[] _times;
		private double[] _values;

		public DateTime[] Times { get { this.EnsureDataLoaded(); return _times; } }
		public double[] YData { get { this.EnsureDataLoaded(); return _values; } }

		public VirtualTimeSeriesRequest(string name, string yLabel, string yUnits, Func<PairedData.IDiscreteTimeSeries> tsFunc) : base(name, "", "Time", yLabel, yUnits)
		{
			_threadsafeTs = new LazyThreadsafe<PairedData.IDiscreteTimeSeries>(tsFunc);
		}

		/// <summary>
		/// Acquire returns the cached series, but the arrays are rebuilt on every property read, so
		/// each read returns a fresh copy.
		/// </summary>
		private void EnsureDataLoaded()
		{
			PairedData.IDiscreteTimeSeries ts = _threadsafeTs.Acquire();
			this._times = ts.Times.ToArray();
			this._values = ts.Values.ToArray();
		}
	}
}
