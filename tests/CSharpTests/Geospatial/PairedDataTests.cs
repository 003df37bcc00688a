/*
 * Exercises the paired-data time series. Rate series are integrated into totals, searched for the
 * time a total is reached, and measured for spread in time, with scaled views checked against that
 * spread. Cumulative and period-cumulative series yield rates and resampled amounts, a velocity
 * series turns magnitude and direction into components, and timesteps give accumulation weights.
 * Every time is an hour offset from T0 through H, so each expected value is plain hour arithmetic.
 */
using Geospatial.PairedData;
using Utility.Units;

namespace CSharpTests.Geospatial;

public class PairedDataTests
{
	static readonly DateTime T0 = new(2024, 1, 1);
	static DateTime H(double hours) => T0.AddHours(hours);

	[Fact]
	public void RateSeriesIntegratesAndFindsTheTimeOfAnAccumulation()
	{
		// Each rate holds over the step that ends at its time: 4/h for the first hour, 2/h for the next two.
		var ts = new RateTimeSeries(new[] { H(0), H(1), H(3) }, new[] { 0d, 4, 2 }, Time.Hours, InterpolationMethod.ApplyPointToPreviousSegment);

		// The totals are 0, then 4 × 1 h = 4, then 4 + 2 × 2 h = 8.
		Assert.Equal(new[] { 0d, 4, 8 }, ts.AccumulatedValues);
		// 0.5 h of 4/h gives 2, plus 1 h of 2/h gives 2, so the total is 4.
		Assert.Equal(4, ts.Integrate(H(0.5), H(2)), 9);
		// Both ends lie in the first step: 0.3 h × 4/h = 1.2.
		Assert.Equal(1.2, ts.Integrate(H(0.5), H(0.8)), 6);
		Assert.Equal(6, ts.SampleAccumulated(H(2)), 9);
		// 6 is reached at 2 h, and 0.75 of the total 8 is also 6.
		Assert.Equal(H(2), ts.TimeToAccumulate(6));
		Assert.Equal(H(2), ts.TimeToAccumulateRatio(0.75));
		// A window past the last time gives the no-data value.
		Assert.Equal(-9999, ts.Integrate(H(4), H(5)));
	}

	[Fact]
	public void RateSeriesPeriodAverageStartingInsideTheSeriesCountsOnlyItsOwnPeriod()
	{
		var ts = new RateTimeSeries(new[] { H(0), H(1), H(2), H(3), H(4) }, new[] { 0d, 1, 1, 1, 1 }, Time.Hours, InterpolationMethod.ApplyPointToPreviousSegment);
		// The period ending at H(3) starts at H(2) and holds one hour at rate 1, so its average is
		// 1.
		Assert.Equal(1, ts.ResampleToPeriodAverage(new[] { H(2), H(3) }, Time.Hours).Values[1], 9);
	}

	[Fact]
	public void RateSeriesStandardDeviationIsTheTimeSpreadWhateverTheAmount()
	{
		// A steady rate over 100 h spreads its amount like a uniform distribution: 100 / sqrt(12) h.
		foreach (var rate in new[] { 1d, 10 })
		{
			var ts = new RateTimeSeries(new[] { H(0), H(100) }, new[] { 0d, rate }, Time.Hours, InterpolationMethod.ApplyPointToPreviousSegment);
			// A steady rate spreads its amount uniformly over 100 h. The standard deviation is 100
			// / √12 ≈ 28.9 h whatever the rate, and the left and right spreads are equal.
			Assert.Equal(100 / Math.Sqrt(12), ts.ComputeStandardDeviation().TotalHours, 0.1);
			ts.ComputeStandardDeviation(out var left, out var right);
			Assert.Equal(100 / Math.Sqrt(12), left.TotalHours, 0.1);
			Assert.Equal(100 / Math.Sqrt(12), right.TotalHours, 0.1);
		}
	}

	[Fact]
	public void ScaledRateSeriesKeepsTheTimeSpreadOfItsBase()
	{
		var ts = new RateTimeSeries(new[] { H(0), H(1), H(3) }, new[] { 0d, 4, 2 }, Time.Hours, InterpolationMethod.ApplyPointToPreviousSegment);
		foreach (var ratio in new[] { 4d, -1 })
		{
			var scaled = new ScaledRateTimeSeries(ts, ratio);
			// Scaling by 4 or by -1 leaves every spread unchanged.
			Assert.Equal(ts.ComputeStandardDeviation(), scaled.ComputeStandardDeviation());
			ts.ComputeStandardDeviation(out var left, out var right);
			scaled.ComputeStandardDeviation(out var scaledLeft, out var scaledRight);
			Assert.Equal(left, scaledLeft);
			Assert.Equal(right, scaledRight);
		}
	}

	[Fact]
	public void CumulativeSeriesGivesRatesOverItsSteps()
	{
		var ts = new CumulativeTimeSeries(new[] { H(0), H(1), H(3) }, new[] { 10d, 14, 18 });

		// The step from 1 h to 3 h adds 4 over 2 h, which is 2/h. H(0) takes the first step's 4/h,
		// and H(4) is past the end.
		Assert.Equal(2, ts.SampleRate(H(2), Time.Hours), 9);
		Assert.Equal(4, ts.SampleRate(H(0), Time.Hours), 9);
		Assert.Equal(-9999, ts.SampleRate(H(4), Time.Hours));

		// The first period has nothing before it, so it is 0. The total at 1.5 h is 14 + 0.5 × 2 =
		// 15, so the next period gains 5 over 1.5 h and the last gains 3 over 1.5 h, which is 2/h.
		var avg = ts.ResampleToPeriodAverage(new[] { H(0), H(1.5), H(3) }, Time.Hours);
		Assert.Equal(0, avg.Values[0], 9);
		Assert.Equal(5 / 1.5, avg.Values[1], 9);
		Assert.Equal(2, avg.Values[2], 9);
	}

	[Fact]
	public void CumulativeSeriesShiftsItsCenterOfMassOntoALaterDate()
	{
		// Half of the total is reached at 1 h.
		var ts = new CumulativeTimeSeries(new[] { H(0), H(1), H(2) }, new[] { 0d, 5, 10 });
		// Half the total is reached at 1 h, so moving it to 3 h shifts every time by 2 h.
		ts.ShiftCenterOfMassTo(H(3));
		Assert.Equal(new[] { H(2), H(3), H(4) }, ts.Times);
	}

	[Fact]
	public void VelocitySeriesTakesTheValueAtTheEndOfTheStep()
	{
		// 90° from north points east, so vx is the magnitude and vy is 0.
		var vs = VelocityTimeSeries.FromMagnitudeDirection(new[] { H(0), H(1), H(2) }, new[] { 1d, 2, 3 }, new[] { 90d, 90, 90 }, DirectionConvention.FromNorth);

		// 1.5 h lies in the step that ends at 2 h, whose magnitude is 3.
		vs.Sample(H(1.5), out var vx, out var vy);
		Assert.Equal(3, vx, 9);
		Assert.Equal(0, vy, 9);

		// An exact step time gives that step's value, and a time past the end gives 0 here, not
		// -9999.
		vs.Sample(new[] { H(1), H(5) }, out var xs, out _);
		Assert.Equal(new[] { 2d, 0 }, xs);
	}

	[Fact]
	public void AccumulatedSeriesResampleFromTheFirstNewTimeAndCloneKeepsTheTotals()
	{
		var cum = new CumulativeTimeSeries(new[] { H(0), H(1), H(3) }, new[] { 10d, 14, 18 });
		Assert.Equal(new[] { 10d, 14, 18 }, ((IAccumulatedTimeSeries)cum).Clone().AccumulatedValues);
		// The first new time is the baseline of 0; then 18 - 14 = 4.
		Assert.Equal(new[] { 0d, 4 }, cum.Resample(new[] { H(1), H(3) }).Values);

		// Per-period amounts 0, 4, 4 accumulate to 0, 4, 8.
		var period = new PeriodCumulativeTimeSeries(new[] { H(0), H(1), H(3) }, new[] { 0d, 4, 4 });
		Assert.Equal(new[] { 0d, 4 }, period.Resample(new[] { H(1), H(3) }).Values);
	}

	[Fact]
	public void AccumulationWeightsOfAWindowInsideOneStepCoverOnlyTheWindow()
	{
		// The window 0.5 h to 1.5 h lies inside the step from 0 h to 2 h.
		var rate = new TimestepCollection(new[] { H(0), H(2) }, TimeSeriesDataType.Rate);
		// For a rate, the index-1 weights sum to 1. For a delta they sum to 0.5, the window's one
		// hour out of the step's two.
		Assert.Equal(1, rate.GetAccumulationWeights(H(0.5), H(1.5)).Where(w => w.Index == 1).Sum(w => w.Weight), 9);

		var delta = new TimestepCollection(new[] { H(0), H(2) }, TimeSeriesDataType.Delta);
		Assert.Equal(0.5, delta.GetAccumulationWeights(H(0.5), H(1.5)).Where(w => w.Index == 1).Sum(w => w.Weight), 9);
	}
}
