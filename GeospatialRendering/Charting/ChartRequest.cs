/*
 * Holds one chart's title and its series, grouped as one list per row, plus an XY series type that
 * adds paired X and Y arrays to the base labels and units.
 */
using System.Collections.Generic;

namespace Geospatial.Rendering.Charting
{
	public class ChartRequest : IChartRequest
	{
		// Require
		public string Title { get; }

		// Data
		public IList<IList<ISeriesRequest>> Series { get; }

		/// <summary>
		/// Starts with zero rows; callers add rows to the mutable Series list.
		/// </summary>
		public ChartRequest(string title)
		{
			this.Title = title;
			this.Series = new List<IList<ISeriesRequest>>();
		}

		public ChartRequest(string title, IList<ISeriesRequest> series)
		{
			this.Title = title;
			// The series make the chart's one row.
			this.Series = new List<IList<ISeriesRequest>> { series };
		}
	}

	public class ChartXYRequest : SeriesRequest, ISeriesXYRequest
	{
		public double[] XData { get; }
		public double[] YData { get; }

		public ChartXYRequest(string name, string xLabel, string xUnits, double[] xData, string yLabel, string yUnits, double[] yData)
			: base(name, xLabel, xUnits, yLabel, yUnits)
		{
			this.XData = xData;
			this.YData = yData;
		}
	}
}
