/*
 * Checks the overview levels a RasterDefinition derives, and which vertex takes the weight when a
 * TinInterpolator extrapolates by nearest neighbour.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace CSharpTests.Geospatial;

public class OverviewAndExtrapolationTests
{
	[Fact]
	public void DefaultOverviewsHalveDownToOneTileOrToOneCell()
	{
		var rdef = new RasterDefinition(new Point(100, 900), 2.0, 600, 1001);
		var levels = rdef.DefaultOverviews();
		// Each level halves rows and columns and rounds up (1001 becomes 501, then 251), doubles
		// the cell size and keeps the top-left corner.
		Assert.Equal(new[] { (300, 501), (150, 251) }, levels.Select(l => (l.Rows, l.Cols)));
		Assert.Equal(new[] { 4.0, 8.0 }, levels.Select(l => l.CellSize));
		Assert.All(levels, l => Assert.Equal((100.0, 900.0), (l.MinX, l.MaxY)));

		var full = rdef.DefaultOverviews(OverviewBehavior.CreateFullPyramid);
		// 1001 columns halve through 501, 251, 126, 63, 32, 16, 8, 4, 2 and 1, which is ten
		// levels.
		Assert.Equal(10, full.Count);
		Assert.Equal((1, 1), (full[^1].Rows, full[^1].Cols));
	}

	[Fact]
	public void NearestNeighborExtrapolationTakesTheNearerPerimeterPoint()
	{
		var interp = new TinInterpolator(TinExtrapolationMethod.NearestNeighbor);
		interp.Initialize(new[] { new Point(0, 0), new Point(10, 0), new Point(0, 10) });
		// (8, -5) lies below edge 0–1 and is √29 from vertex 1 but √89 from vertex 0, so all
		// weight goes to index 1.
		interp.Query(new Point(8, -5), out var indexes, out var weights);
		Assert.Equal(new[] { 1 }, indexes);
		Assert.Equal(new[] { 1.0 }, weights);
	}
}
