using Geospatial.PairedData;

namespace CSharpTests.GeospatialH;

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
}
