/*
 * Transforms points and extents between WGS84 and UTM zone 15, and round-trips a point through
 * ReprojectionTransformer.
 */
using Geospatial.GDALAssist;
using Geospatial.Vectors;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class ProjectorTests
{
	public ProjectorTests() => GDALSetup.InitializeMultiplatform();

	static readonly Projection Utm15 = new EPSGProjection(32615);

	[Fact]
	public void TransformsPointsAndExtents()
	{
		// Longitude -93 is zone 15's central meridian.
		var pts = new List<Point> { new Point(-93, 45) };
		Projector.TransformPoints(WellKnownProjections.WGS84, Utm15, pts);
		Assert.Equal(500000, pts[0].X, 3);
		Assert.Equal(4982950.4, pts[0].Y, 1);

		var box = Projector.GetBoundingBox(new Extent(-93.1, -92.9, 44.9, 45.1), WellKnownProjections.WGS84, Utm15);
		// The box is checked within ranges only: a 0.2-degree square about the central meridian
		// spans about 15 km.
		Assert.InRange(box.MinX, 492000, 493000);
		Assert.InRange(box.MaxX, 507000, 508000);
		Assert.InRange(box.MinY, 4971000, 4972000);
	}

	[Fact]
	public void ReprojectionTransformerGoesBothWays()
	{
		using var t = new ReprojectionTransformer(WellKnownProjections.WGS84, Utm15);
		var there = t.Transform(new List<Point> { new Point(-92.5, 44.5) });
		Assert.NotEqual(-92.5, there[0].X);
		var back = t.ReverseTransform(there);
		// Going there and back must return the starting coordinates to 9 decimal places.
		Assert.Equal(-92.5, back[0].X, 9);
		Assert.Equal(44.5, back[0].Y, 9);
	}
}
