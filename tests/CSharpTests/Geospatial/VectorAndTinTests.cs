using Geospatial.Vectors;

namespace CSharpTests.Geospatial;

public class VectorAndTinTests
{
	private static Polygon Square(double size) =>
		new Polygon(new[] { new Point(0, 0), new Point(size, 0), new Point(size, size), new Point(0, size) });

	[Fact]
	public void PolylinesCrossAndOffsetToTheLeft()
	{
		var a = new Polyline(new[] { new Point(0, 0), new Point(10, 10) });
		var b = new Polyline(new[] { new Point(0, 10), new Point(10, 0) });
		var hit = Assert.Single(a.GetAllIntersections(b));
		Assert.Equal(5, hit.AIntersection.Point.X, 9);
		Assert.Equal(5, hit.AIntersection.Point.Y, 9);
		Assert.Equal(0.5, hit.AIntersection.Fraction, 9);

		var east = new Polyline(new[] { new Point(0, 0), new Point(100, 0) });
		OffsetPolylineFactory.ComputeSimpleOffset(20, east, out var left, out var right);
		Assert.All<Point>(left, p => Assert.Equal(10, p.Y, 9));
		Assert.All<Point>(right, p => Assert.Equal(-10, p.Y, 9));
	}

	[Fact]
	public void PolygonAreaAndContainment()
	{
		var sq = Square(4);
		Assert.Equal(16, Math.Abs(sq.Area), 9);
		Assert.True(sq.Contains(new Point(1, 3)));
		Assert.False(sq.Contains(new Point(5, 1)));
	}

	[Fact]
	public void DelaunayTinSamplesAPlane()
	{
		// z = x + 2y over a 10 x 10 square with one interior mass point.
		double Z(double x, double y) => x + 2 * y;
		var corners = new[] { new Point(0, 0), new Point(10, 0), new Point(10, 10), new Point(0, 10) };
		var perimeter = new Polygon(corners, corners.Select(p => Z(p.X, p.Y)).ToList());
		var mass = new PointCollection(new[] { new Point(4, 6) }, new[] { Z(4, 6) });

		Tin tin = new DelaunayTinFactory().ComputeTIN(perimeter, null, mass);

		Assert.True(tin.HasZ);
		var sample = tin.SamplePoint(new Point(7, 3));
		Assert.Equal(Z(7, 3), sample.Z, 6);
		Assert.True(double.IsNaN(tin.SamplePoint(new Point(20, 20)).Z));
	}

	[Fact]
	public void MeshFromPerimeterAndCellCenters()
	{
		var centers = new List<Point>();
		for (int i = 0; i < 3; i++)
			for (int j = 0; j < 3; j++)
				centers.Add(new Point(5 + 10 * i, 5 + 10 * j));

		Mesh mesh = MeshFactory.CreateMesh(Square(30), centers);

		Assert.True(mesh.IsValid());
		Assert.Equal(9, mesh.NonVirtualCellCount);
		// The nine square cells together cover the whole perimeter.
		double area = Enumerable.Range(0, mesh.NonVirtualCellCount).Sum(c => mesh.CellPolygonArea(c));
		Assert.Equal(900, area, 3);
	}

	[Fact]
	public void PointCollectionKeepsEachZWithItsPointOnRemoveAndInsert()
	{
		var pc = new PointCollection(new[] { new Point(0, 0), new Point(1, 0), new Point(2, 0), new Point(3, 0) }, new[] { 10.0, 11.0, 12.0, 13.0 });
		pc.RemovePoints(new[] { false, true, false, false });
		Assert.Equal(new[] { 10.0, 12.0, 13.0 }, pc.Z);

		pc.Insert(1, new Point(1, 0));
		Assert.Equal(4, pc.Z.Count);
		Assert.Equal(new[] { 12.0, 13.0 }, pc.Z.Skip(2));
	}

	[Fact]
	public void PointsAtDistancesStopAfterTheLastDistance()
	{
		var line = new Polyline(new[] { new Point(0, 0), new Point(10, 0), new Point(20, 0), new Point(30, 0) });
		var only = Assert.Single(line.PointsAtDistancesSorted(new[] { 5.0 }));
		Assert.Equal(5, only.Point.X, 9);
	}

	[Fact]
	public void PolygonCountsACrossingAtAVertexOnceAndMeasuresAlongTheLine()
	{
		var diamond = new Polygon(new[] { new Point(2, 0), new Point(4, 2), new Point(2, 4), new Point(0, 2) });
		Assert.True(diamond.ContainsFuzzy(2, 1));
		Assert.True(diamond.ContainsFuzzy(2, 3));

		// The line meets the left edge (stored last) at 5 and the right edge at 15.
		var across = new Polyline(new[] { new Point(-5, 5), new Point(15, 5) });
		var inside = Assert.Single(Square(10).GetContainedSubsegments(across));
		Assert.Equal(5, inside.Item1, 9);
		Assert.Equal(15, inside.Item2, 9);
	}

	[Fact]
	public void CleanedTinKeepsEachPointsElevation()
	{
		double Z(double x, double y) => x + 2 * y;
		var corners = new[] { new Point(0, 0), new Point(10, 0), new Point(10, 10), new Point(0, 10) };
		var perimeter = new Polygon(corners, corners.Select(p => Z(p.X, p.Y)).ToList());
		var mass = new PointCollection(new[] { new Point(4, 6), new Point(7, 3) }, new[] { Z(4, 6), Z(7, 3) });

		Tin tin = new DelaunayTinFactory { KeepDeletedTriangles = false }.ComputeTIN(perimeter, null, mass);

		Assert.True(tin.IsCleaned);
		Assert.Equal(tin.Count, tin.Z.Count);
		for (int i = 0; i < tin.Count; i++)
			Assert.Equal(Z(tin[i].X, tin[i].Y), tin.Z[i], 6);
	}
}
