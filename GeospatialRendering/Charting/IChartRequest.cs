using System.Collections.Generic;

namespace Geospatial.Rendering.Charting
{
	/// <summary>
	/// The chart title plus the series drawn on it.
	/// </summary>
	public interface IChartRequest
	{
		// Required
		string Title { get; }

		// Data

		// One list of series per row of the chart.
		IList<IList<ISeriesRequest>> Series { get; }
	}
}
