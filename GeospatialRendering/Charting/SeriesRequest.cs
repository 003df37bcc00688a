/*
 * Holds the shared series fields, set once through the constructor, with symbology starting at the
 * library default and the chart type fixed at Line, since it has no setter; subclasses add the
 * data arrays.
 */
namespace Geospatial.Rendering.Charting
{
	public class SeriesRequest : ISeriesRequest
	{
		// Required
		public string Name { get; }

		// Requierd
		public string XAxisLabel { get; }
		public string XAxisUnits { get; }

		// Required
		public string YAxisLabel { get; }
		public string YAxisUnits { get; }

		// Display properties
		public VectorSymbology Symbology { get; set; } = VectorSymbology.DefaultSymbology();

		public ChartType ChartType { get; } = ChartType.Line;

		public SeriesRequest(string name, string xLabel, string xUnits, string yLabel, string yUnits)
		{
			this.Name = name;
			this.XAxisLabel = xLabel;
			this.XAxisUnits = xUnits;
			this.YAxisLabel = yLabel;
			this.YAxisUnits = yUnits;
		}
	}
}
