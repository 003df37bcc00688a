using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.DataStructures;
using Utility.Units;

namespace CSharpTests.Geospatial;

public class AccumulatedTimeSeriesTests
{
	static readonly DateTime T0 = new(2024, 1, 1);

	[Fact]
	public void AccumulatedSeriesAnswersTotalsBetweenTimesAndTheTimeOfATotal()
	{
		var ts = new AccumulatedTimeSeries();
		ts.Add(T0, 0);
		ts.Add(T0.AddHours(2), 10);
		ts.Add(T0.AddHours(4), 30);
		IAccumulatedTimeSeries acc = ts;

		Assert.Equal(15, acc.SampleAccumulatedDuring(T0.AddHours(1), T0.AddHours(3)), 9);
		Assert.Equal(T0.AddHours(3), acc.TimeToAccumulate(20));
		Assert.Equal(new[] { 0d, 10, 30 }, acc.AccumulatedValues);
	}

	[Fact]
	public void CellRatesComeInTheTimeDenominatorAndOnlyOverTheRaster()
	{
		// One 10 m cell raining a steady 48 per day.
		var cell = new RasterDefinition(new Point(0, 10), 10, 1, 1);
		var perDay = new AccumulatedRaster(cell, new[] { T0, T0.AddHours(6) },
			new List<Any<float[]>> { new float[] { 48 }, new float[] { 48 } }, Time.Days);
		var rasterizer = perDay.AsAccumulatedRasterizer(cell);
		Assert.Same(Time.Days, rasterizer.TimeDenominator);

		// The request reaches one cell past the raster; a reused buffer must not keep its 5 there.
		var wider = new RasterDefinition(new Point(0, 10), 10, 1, 2);
		float[] rates = { 5, 5 };
		rasterizer.ResampleRates(new ResampleArgs(wider), T0.AddHours(3), ref rates);
		Assert.Equal(new[] { 48f, -9999f }, rates);
	}
}
