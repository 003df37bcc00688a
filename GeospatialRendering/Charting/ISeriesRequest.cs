/*
 * Describes one chart series by name, axis labels and units, symbology and chart type, with two
 * extensions carrying numeric X and Y arrays or time stamps with Y values.
 */
using System;

namespace Geospatial.Rendering.Charting
{
	public interface ISeriesRequest
	{
		VectorSymbology Symbology { get; }

		// Required
		string Name { get; }

		// Required
		string XAxisLabel { get; }
		string XAxisUnits { get; }

		// Required
		string YAxisLabel { get; }
		string YAxisUnits { get; }

		ChartType ChartType { get; }
	}

	public interface ISeriesXYRequest : ISeriesRequest
	{
		// Required

		double[] XData { get; }
		double[] YData { get; }
	}

	public interface ITimeSeriesRequest : ISeriesRequest
	{
		DateTime[] Times { get; }

		// Required
		double[] YData { get; }
	}
}
