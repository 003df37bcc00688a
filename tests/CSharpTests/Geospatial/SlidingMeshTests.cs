using System.Text.Json;
using Geospatial.Vectors;
using Geospatial.Vectors.MeshTopology;
using Geospatial.Vectors.Topology;

namespace CSharpTests.Geospatial;

public class SlidingMeshTests
{
	private static double Area(Mesh mesh) => Enumerable.Range(0, mesh.CellCount).Sum(c => Math.Abs(mesh.CellSimpleArea(c)));

	private static SlidingMesh Cells(params Point[][] cells)
	{
		var dm = new DynamicMesh();
		var nodes = new Dictionary<Point, int>();
		foreach (var cell in cells)
			dm.AddCellFromNodes(cell.Select(p => nodes.TryGetValue(p, out int n) ? n : nodes[p] = dm.AddNode(p)).ToList());
		return new SlidingMesh(dm);
	}

	[Fact]
	public void TrianglesMergeIntoAQuadOnlyWhenTheirCircumcentresAreClose()
	{
		// A square split on its diagonal: both circumcentres are its centre.
		var square = Cells(new[] { new Point(0, 0), new Point(1, 0), new Point(1, 1) }, new[] { new Point(0, 0), new Point(1, 1), new Point(0, 1) });
		Assert.Equal(1, square.MergeTriangles(square.UnconstrainedFaces().ToList()));
		Assert.Equal(4, square.CellNumSides(square.CellIterator().Single()));

		// A convex quad far from cyclic: circumcentres (2, 0.5) and (1.75, 1.5) lie 0.25 diagonals apart.
		Point[] a = { new(0, 0), new(4, 0), new(4, 1) }, b = { new(0, 0), new(4, 1), new(0, 3) };
		var kite = Cells(a, b);
		Assert.Equal(0, kite.MergeTriangles(kite.UnconstrainedFaces().ToList()));
		Assert.Equal(1, Cells(a, b).MergeTriangles(kite.UnconstrainedFaces().ToList(), circumcenterThreshold: 0.3));
	}

	[Fact]
	public void FillGapsPavesAHoleLeftInTheMesh()
	{
		var dm = new DynamicMesh();
		var map = dm.AddCartesian(5, 5, new Point(0, 0), new Point(40, 40));
		var mesh = new SlidingMesh(dm);
		for (int f = 0; f < mesh.FaceCount; f++) mesh.FaceTargetLength[f] = 10f;
		mesh.DeleteCell(map[3, 3]);   // an inner cell

		mesh.FillGaps();

		var cells = SlidingMesh.Merge(new[] { mesh }).ToMesh();
		Assert.Equal(1600, Area(cells), 6);
		Assert.True(cells.CellCount > 15);
	}

	[Fact]
	public void StitchingJoinsTwoNodeStringsWithCounterClockwiseTriangles()
	{
		var mesh = new DynamicMesh();
		var south = Enumerable.Range(0, 5).Select(i => mesh.AddNode(new Point(i * 10, 0))).ToList();
		var north = Enumerable.Range(0, 3).Select(i => mesh.AddNode(new Point(i * 20, 10))).ToList();
		var faces = new List<int>();

		mesh.StitchNodeStringsNearest(south, north, faces, true);

		Assert.Equal(6, mesh.CellCount);
		Assert.All(mesh.CellIterator(), c => Assert.True(mesh.CellSimplePolygon(c).Area < 0));   // negative is counter-clockwise
		Assert.Equal(400, mesh.CellIterator().Sum(mesh.CellSimpleArea), 9);
		Assert.Equal(mesh.FaceCount, faces.Count);
		Assert.Throws<DynamicMeshException>(() => mesh.StitchNodeStringsNearest(south, new List<int>(), faces, true));
	}

	[Fact]
	public void SmoothingMovesADisplacedNodeBackToTheMeanOfItsNeighbours()
	{
		var dm = new DynamicMesh();
		var map = dm.AddCartesian(3, 3, new Point(0, 0), new Point(20, 20));
		var mesh = new SlidingMesh(dm);
		for (int f = 0; f < mesh.FaceCount; f++) mesh.FaceTargetLength[f] = 10f;
		int centre = map[2, 2];
		Assert.True(mesh.MovePoint(centre, new Point(13, 8)));

		new MeshSmoother(mesh, mesh.InternalNodes()).Optimize(1);

		Assert.Equal(new Point(10, 10), mesh.NodePoints[centre]);
	}

	[Fact]
	public void AMeshWithFreeNodesReadsBackFromJson()
	{
		var dm = new DynamicMesh();
		dm.AddCartesian(3, 3, new Point(0, 0), new Point(20, 20));
		var mesh = new SlidingMesh(dm);
		var json = JsonSerializer.Serialize(mesh.SimpleRepr());

		var copy = new SlidingMesh();
		copy.UpdateFromJson(JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(json)!);

		Assert.Equal(mesh.NodeCount, copy.NodeCount);
		Assert.All(Enumerable.Range(0, copy.NodeCount), n => Assert.True(copy.NodePointOnConstraint[n].IsNull()));
		Assert.Equal(400, copy.CellIterator().Sum(copy.CellSimpleArea), 9);
	}

	[Fact]
	public void LineSearchReturnsTheInteriorMinimumNearABound()
	{
		// The walk from the start ends its bracket on a bound, then the golden-section search finds
		// the lower value just inside it.
		foreach (var min in new[] { 0.0006, 0.9994 })
		{
			var search = new UnivariateMinimizer(x => Math.Abs(x - min), 0.5, 0, 1);
			Assert.True(search.Minimize(out double x));
			Assert.InRange(search.fOpt, 0, 1e-4);
			Assert.Equal(Math.Abs(x - min), search.fOpt);
		}
	}

	[Fact]
	public void LaplacianOfLinearBoundaryValuesIsLinearInside()
	{
		var inner = new[] { new Point(3, 4), new Point(6, 2), new Point(5, 7) };
		Tin tin = DelaunayTinFactory.ComputeCleanTin(Polygon.FromExtent(new Extent(0, 10, 0, 10)), null, inner);
		var values = tin.Points.Select(p => inner.Contains(p) ? double.NaN : p.X + 2 * p.Y).ToArray();

		new TinLaplacian(tin).SolveLaplacian(values, null);

		foreach (var p in inner)
			Assert.Equal(p.X + 2 * p.Y, values[tin.Points.ToList().IndexOf(p)], 4);
	}
}
