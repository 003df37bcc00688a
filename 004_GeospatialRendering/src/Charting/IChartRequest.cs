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

		IList<ISeriesRequest> Series { get; }
	}
}
