using Geospatial.Vectors;

namespace CSharpTests.Geospatial;

public class TFEMeshTests
{
	[Fact]
	public void TFEMeshBurnsFacesPerimeterAndBreaklineIntoTheTin()
	{
		var perimeter = new Polygon(new[] { new Point(0, 0), new Point(30, 2), new Point(33, 28), new Point(-2, 31) });
		var centers = new List<Point>();
		for (int i = 0; i < 3; i++)
			for (int j = 0; j < 3; j++)
				centers.Add(new Point(4 + 9 * i + (i * j) % 3, 5 + 9 * j + (i + j) % 2));
		var breakline = new Polyline(new[] { new Point(2, 15), new Point(28, 15) });
		var factory = new TFEMeshFactory { TrackDiagnostics = true };

		Mesh mesh = factory.CreateMesh(perimeter, centers, new List<Polyline> { breakline });

		Assert.Equal(9, mesh.Cells.Length);
		Tin tin = factory.DiagnosticInfo.MeshTin;
		int perim = 0, bline = 0;
		for (int t = 0; t < tin.TriangleCount; t++)
		{
			var d = tin.TriangleDefinition[t];
			// Every burn splits triangles in place; none may turn clockwise.
			Assert.True(Vector.CrossProduct(tin.Points[d.p0], tin.Points[d.p1], tin.Points[d.p2]) >= 0);
			if (d.IsAnyEdgePerimeter) perim++;
			if (d.IsAnyEdgeBreakline) bline++;
		}
		Assert.True(perim > 0 && bline > 0);
	}
}

public class MeshFactoryBreaklineTests
{
	[Fact]
	public void BreaklineDrawsNearbyFacePointsOntoIt()
	{
		var perimeter = new Polygon(new[] { new Point(0, 0), new Point(40, 0), new Point(40, 40), new Point(0, 40) });
		var centers = new List<Point>();
		for (int i = 0; i < 4; i++)
			for (int j = 0; j < 4; j++)
				centers.Add(new Point(5 + 10 * i, 5 + 10 * j));
		var breakline = new Polyline(new[] { new Point(3, 19), new Point(37, 21) });

		Mesh mesh = MeshFactory.CreateMesh(perimeter, centers, new List<Polyline> { breakline });

		Assert.True(mesh.IsValid());
		double area = Enumerable.Range(0, mesh.NonVirtualCellCount).Sum(c => mesh.CellPolygonArea(c));
		Assert.Equal(1600, area, 3);
		// The grid corners (10,20), (20,20) and (30,20) now sit on the breakline.
		var seg = new Segment(breakline[0], breakline[1]);
		foreach (double x in new[] { 10.0, 20, 30 })
			Assert.Contains(mesh.FacePoints, fp => Math.Abs(fp.Point.X - x) < 1 && Math.Abs(seg.PerpendicularSignedDistance(fp.Point)) < 1e-6);
	}
}
