using Geospatial.Vectors;

namespace CSharpTests.GeospatialC;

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
