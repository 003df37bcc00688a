using Geospatial;
using Geospatial.Rasters;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Geospatial.VelocityFields;

namespace CSharpTests.Geospatial;

public class TransformerAndVelocityFieldTests
{
	[Fact]
	public void ChainedTransformIsUndoneByItsInverse()
	{
		ISpatialTransformer xf = new MultiTransformer(new ISpatialTransformer[]
		{
			new RotateTransformer(new Point(1, 1), 90, RotationUnits.Degrees, Orientation.CounterClockwise),
			new TranslateTransformer(10, 0),
			new ScaleTransformer(new Point(0, 0), 3, 2),
		});

		// (2,1) turns a quarter about (1,1) to (1,2), moves to (11,2), then scales to (22,6).
		var moved = xf.Transform(new Point(2, 1));
		Assert.Equal(22, moved.X, 9);
		Assert.Equal(6, moved.Y, 9);

		var back = xf.GetInvertedTransformer().Transform(moved);
		Assert.Equal(2, back.X, 9);
		Assert.Equal(1, back.Y, 9);
	}

	[Fact]
	public void TransformedResamplerReportsItsExtentInTargetSpace()
	{
		IResample<float> src = new MemoryRaster<float>(new RasterDefinition(new Point(0, 20), 10, 2, 2), new float[4]);
		var ext = src.WithTransformer(new TranslateTransformer(100, 0)).ValidExtent;
		Assert.Equal(100, ext.MinX, 9);
		Assert.Equal(120, ext.MaxX, 9);
	}

	[Fact]
	public void TransformedAccumulatedResamplerReportsItsExtentInTargetSpace()
	{
		var src = new ConstantTimeSeriesResampler<float>(1, new Extent(0, 20, 0, 20)).AsAccumulatedResampler(global::Geospatial.PairedData.TimeSeriesDataType.Rate, global::Utility.Units.Time.Hours);
		var ext = src.WithTransformer(new TranslateTransformer(100, 0)).ValidExtent;
		Assert.Equal(100, ext.MinX, 9);
		Assert.Equal(120, ext.MaxX, 9);
	}

	[Fact]
	public void RoundingKeepsNoDataAndRoundsToTheChosenStep()
	{
		var data = new[] { 1.03f, -9999f, 2.2f };
		RoundValueTransformer<float>.FromRoundTo(RoundTo.Sixteenths).Transform(data.AsMemory(), -9999f);
		Assert.Equal(new[] { 1f, -9999f, 2.1875f }, data);

		var d = new[] { 1.2345, 2.0 };
		RoundValueTransformer<double>.FromRoundTo(RoundTo.Hundredths).Transform(d.AsMemory(), null);
		Assert.Equal(new[] { 1.23, 2.0 }, d);
	}

	[Fact]
	public void ParticleFollowsTheCircularField()
	{
		var field = new CircularStaticVelocityField(new Point(0, 0));
		var start = new Point(1, 0);
		const float dt = 0.01f;
		float time = 157 * dt;

		var rk4 = VectorRungeKutta.Follow(RungeKuttaOrder.RK4, field, start, time, dt);
		var exact = field.GetPosition(start, time);
		Assert.Equal(exact.X, rk4.X, 4);
		Assert.Equal(exact.Y, rk4.Y, 4);
		Assert.Equal(-1, rk4.Y, 3);

		// A single-sample step drifts off the circle; the midpoint and four-stage steps stay close.
		var euler = VectorRungeKutta.Follow(RungeKuttaOrder.RK1, field, start, time, dt);
		var rk2 = VectorRungeKutta.Follow(RungeKuttaOrder.RK2, field, start, time, dt);
		Assert.True(euler.DistanceTo(new Point(0, 0)) > 1.005);
		Assert.Equal(1, rk2.DistanceTo(new Point(0, 0)), 3);
	}

	[Fact]
	public void CircularFieldTurnsAboutAnOffCentre()
	{
		// Speed equals the radius, so a quarter turn takes pi/2 whatever the radius; the turn is clockwise.
		var field = new CircularStaticVelocityField(new Point(5, 5));
		var end = field.GetPosition(new Point(7, 5), (float)(Math.PI / 2));
		Assert.Equal(5, end.X, 4);
		Assert.Equal(3, end.Y, 4);
	}
}
