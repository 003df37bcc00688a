/*
 * Writes a chart request to a binary stream and reads it back, with the reader consuming fields in
 * exactly the order the writer emits them. The layout is the title, a row count, then for each row
 * a column count followed by its series. A series is five strings, then its symbology (pen colour,
 * pen width, fill colour, each colour as three RGB bytes), then a two-letter kind tag and two
 * arrays. Only XY and time series are handled, and XYSeriesRequest holds the two value arrays
 * alongside the base labels.
 */
using System.Windows.Media;
using Utility.Systems;

namespace Geospatial.Rendering.Charting;

public static class ChartHelper
{
	private const string XYMagic = "XY";
	private const string TSMagic = "TS";

	public static void Serialize(IChartRequest req, BinaryWriter bw)
	{
		bw.WriteString(req.Title);
		// Rows may hold different numbers of series. For example, two rows of three and one series
		// write the title, 2, 3, the three series, 1, then the one series.
		bw.Write(req.Series.Count);
		for (int i = 0; i < req.Series.Count; ++i)
		{
			var rowSeries = req.Series[i];
			bw.Write(rowSeries.Count);
			for (int j = 0; j < rowSeries.Count; ++j)
			{
				var series = rowSeries[j];
				SerializeSeriesRequest(series, bw);
			}
		}
	}

	public static IChartRequest Deserialize(BinaryReader br)
	{
		var title = Pipe.ReadString(br);
		int rows = br.ReadInt32();

		var args = new ChartRequest(title);
		for (int i = 0; i < rows; ++i)
		{
			var row = new List<ISeriesRequest>();
			args.Series.Add(row);
			int cols = br.ReadInt32();
			for (int j = 0; j < cols; ++j)
			{
				var series = DeserializeSeriesRequest(br);
				row.Add(series);
			}
		}

		return args;
	}

	private static void SerializeSeriesRequest(ISeriesRequest series, BinaryWriter bw)
	{
		bw.WriteString(series.Name);
		bw.WriteString(series.XAxisLabel);
		bw.WriteString(series.XAxisUnits);
		bw.WriteString(series.YAxisLabel);
		bw.WriteString(series.YAxisUnits);
		SerializeSymbology(series.Symbology, bw);

		if (series is XYSeriesRequest xySeries)
		{
			bw.WriteString(XYMagic);
			bw.WriteArray(xySeries.XData);
			bw.WriteArray(xySeries.YData);
		}
		else if (series is TimeSeriesRequest tsSeries)
		{
			bw.WriteString(TSMagic);
			bw.WriteArray(tsSeries.Times);
			bw.WriteArray(tsSeries.YData);
		}
		else
		{
			// By the time this throws, this series' strings and symbology are already in the
			// writer.
			throw new Exception("Could not serialize " + series.GetType().ToString());
		}
	}

	private static ISeriesRequest DeserializeSeriesRequest(BinaryReader br)
	{
		var name = Pipe.ReadString(br);
		var xLabel = Pipe.ReadString(br);
		var xUnits = Pipe.ReadString(br);
		var yLabel = Pipe.ReadString(br);
		var yUnits = Pipe.ReadString(br);
		var symb = DeserializeSymbology(br);

		var kind = Pipe.ReadString(br);
		if (kind == XYMagic)
		{
			double[] xData = br.ReadArray<double>();
			double[] yData = br.ReadArray<double>();

			return new XYSeriesRequest(name, xLabel, xUnits, xData, yLabel, yUnits, yData)
			{
				Symbology = symb
			};
		}
		else if (kind == TSMagic)
		{
			DateTime[] x = br.ReadArray<DateTime>();
			double[] y = br.ReadArray<double>();

			return new TimeSeriesRequest(name, yLabel, yUnits, x, y);
		}
		// Any other tag returns null without reading further, and Deserialize adds that null to
		// the row.
		return null;
	}

	private static void SerializeSymbology(VectorSymbology symb, BinaryWriter bw)
	{
		SerializeColor(symb.PenColor, bw);
		bw.Write(symb.PenWidth);
		SerializeColor(symb.FillColor, bw);
	}

	private static VectorSymbology DeserializeSymbology(
		BinaryReader br
	)
	{
		var penColor = DeserializeColor(br);
		var penWidth = br.ReadDouble();
		var fillColor = DeserializeColor(br);
		return new VectorSymbology(penColor, penWidth, fillColor);
	}

	/// <summary>
	/// Only R, G and B are written, not alpha. DeserializeColor rebuilds with Color.FromRgb, so
	/// every colour read back is fully opaque.
	/// </summary>
	private static void SerializeColor(Color color, BinaryWriter bw)
	{
		bw.Write(color.R);
		bw.Write(color.G);
		bw.Write(color.B);
	}

	private static Color DeserializeColor(BinaryReader br)
	{
		var r = br.ReadByte();
		var g = br.ReadByte();
		var b = br.ReadByte();
		return Color.FromRgb(r, g, b);
	}
}

public class XYSeriesRequest : SeriesRequest
{
	public double[] XData { get; }
	public double[] YData { get; }

	public XYSeriesRequest(
		string name,
		string xLabel,
		string xUnits,
		double[] xData,
		string yLabel,
		string yUnits,
		double[] yData
	) : base(name, xLabel, xUnits, yLabel, yUnits)
	{
		// The arrays are kept by reference, so later changes to the caller's arrays show through
		// here.
		XData = xData;
		YData = yData;
	}
}
