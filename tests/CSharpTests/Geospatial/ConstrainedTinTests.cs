/*
 * Tests constrained TIN building through DelaunayTinFactory. Crossing breaklines must meet at an
 * inserted point, a nested perimeter must remove the triangles inside it, and a duplicated
 * breakline must fire the over-constrained callback. SurfaceQueryTests checks that a polygon added
 * to a SurfaceQuery marks its interior bins as complete coverage and its boundary bins as partial.
 */
using Geospatial;
using Geospatial.Vectors;

namespace CSharpTests.Geospatial;

public class ConstrainedTinTests
{
	internal static Polygon Rect(double x0, double y0, double x1, double y1) =>
		new Polygon(new[] { new Point(x0, y0), new Point(x1, y0), new Point(x1, y1), new Point(x0, y1) });

	internal static Polyline Line(double x0, double y0, double x1, double y1) =>
		new Polyline(new[] { new Point(x0, y0), new Point(x1, y1) });

	/// <summary>
	/// Coordinates are compared exactly, and the method returns -1 when no point matches, which the
	/// tests check with x &gt;= 0.
	/// </summary>
	internal static int IndexOf(Tin tin, double x, double y) => tin.Points.ToList().FindIndex(p => p.X == x && p.Y == y);

	/// <summary>
	/// An edge counts as crossing only when both out values f and g lie strictly between 1e-9 and 1
	/// - 1e-9. A contact at an end of either segment is therefore ignored.
	/// </summary>
	private static bool Crosses(Tin tin, Segment s) =>
		tin.GetAllEdgeDefinitions().Any(ed =>
			s.Intersects(tin.Edge(ed), out _, out _, out double f, out double g, 0) && f > 1e-9 && f < 1 - 1e-9 && g > 1e-9 && g < 1 - 1e-9);

	[Fact]
	public void CrossingBreaklinesMeetAtAnInsertedPointAndKeepTheirDirection()
	{
		var f = new DelaunayTinFactory();
		f.AddBreaklines(new[] { Line(1, 5, 9, 5), Line(5, 1, 5, 9) });
		Tin tin = f.ComputeTIN();

		Assert.False(Crosses(tin, new Segment(new Point(1, 5), new Point(9, 5))));
		Assert.False(Crosses(tin, new Segment(new Point(5, 1), new Point(5, 9))));
		int x = IndexOf(tin, 5, 5);
		Assert.True(x >= 0);
		// The edge from the inserted (5, 5) up to (5, 9) must carry constraint index 1, the
		// vertical breakline.
		Assert.True(f.IsConstrained(x, IndexOf(tin, 5, 9), out _, out int up) && up == 1);

		// Breakline 1 runs from (5, 1) to (5, 9), so with false its edge rises in Y and with true
		// it falls.
		Assert.True(f.FindConstrainedEdge(1, false, true, out var e));
		Assert.True(tin.Points[e.Item2].Y > tin.Points[e.Item1].Y);
		Assert.True(f.FindConstrainedEdge(1, true, true, out e));
		Assert.True(tin.Points[e.Item2].Y < tin.Points[e.Item1].Y);
	}

	[Fact]
	public void IslandTrianglesAreDeleted()
	{
		var f = new DelaunayTinFactory();
		f.AddPerimeter(Rect(0, 0, 10, 10));
		f.AddPerimeter(Rect(3, 3, 6, 6));
		Tin tin = f.ComputeTIN();

		var live = Enumerable.Range(0, tin.TriangleCount).Where(t => !tin.TriangleDefinition[t].IsDeleted).ToList();
		// The outer square's area of 100 minus the 3 x 3 hole gives 91, checked to six decimals.
		Assert.Equal(100 - 9, live.Sum(t => Math.Abs(tin.Triangles[t].Area)), 6);
		Assert.DoesNotContain(live, t => new Extent(3, 6, 3, 6).Contains(tin.Triangles[t].Centroid()));
	}

	[Fact]
	public void OverlappingBreaklinesAreReportedAndTheFirstIndexKept()
	{
		var f = new DelaunayTinFactory(new TriangulationParameters { ConstrainedEdgeMode = ConstrainedEdgeMode.UseFirstConstraining });
		var reported = new List<(int, int)>();
		f.OnEdgeOverConstrained = (old, added) => reported.Add((old.EnforcedFromIndex, added.EnforcedFromIndex));
		f.AddBreaklines(new[] { Line(0, 0, 10, 0), Line(0, 0, 10, 0), Line(0, 5, 10, 5) });
		f.ComputeTIN();

		// Only breakline 1 duplicates breakline 0; the line at y = 5 overlaps nothing.
		Assert.Equal(new[] { (0, 1) }, reported.Distinct());
		Assert.True(f.FindConstrainedEdge(0, false, true, out _));
		// Under UseFirstConstraining, edges shared by the two duplicates keep index 0, so no edge
		// is found for index 1.
		Assert.False(f.FindConstrainedEdge(1, false, true, out _));
	}
}

public class SurfaceQueryTests
{
	[Fact]
	public void PolygonLayerCoversTheBinsInsideIt()
	{
		var square = new Polygon(new[] { new Point(0, 0), new Point(0, 100), new Point(100, 100), new Point(100, 0) });
		Assert.True(ComplexPolygon.TryCreateComplexPolygon(new[] { square }, out var cpg));
		var q = new SurfaceQuery();
		q.Add(cpg);

		var idx = q.SpatialIndex;
		Assert.Equal(SpatialCoverage.CompleteCoverage, Assert.Single(idx.GetElements(new Point(50, 50))).Coverage);
		// The point (99.9, 50) lies just inside the square's right side, so its bin straddles the
		// boundary.
		var edgeBin = idx.Raster.CellIndex(new Point(99.9, 50));
		Assert.Equal(SpatialCoverage.PartialCoverage, Assert.Single(idx.Bins[edgeBin]).Coverage);
	}
}
