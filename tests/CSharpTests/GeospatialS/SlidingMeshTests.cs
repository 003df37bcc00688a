using Geospatial.Vectors;
using Geospatial.Vectors.MeshTopology;
using Geospatial.Vectors.Topology;

namespace CSharpTests.GeospatialS;

public class SlidingMeshTests
{
	/// <summary>One clockwise square region, 100 on a side (as Topology hands regions on), its arcs discretized every 10.</summary>
	internal static ConceptualMesh Square(PatchType patch)
	{
		var cm = new ConceptualMesh();
		int c = cm.AddCell();
		var n = new[] { cm.AddNode(new Point(0, 0)), cm.AddNode(new Point(0, 100)), cm.AddNode(new Point(100, 100)), cm.AddNode(new Point(100, 0)) };
		for (int i = 0; i < 4; i++)
		{
			int f = cm.AddFace(n[i], n[(i + 1) % 4], c, -99);
			cm.CellAddFace(c, f, 0);
			cm.FaceDiscretization[f] = new DiscretizeLine(10.0);
			cm.SetArcNodesFromSmooth(f, cm.FaceDiscretization[f], false);
		}
		cm.CellRegionMetadata[c] = new MeshRegionMetadata(patch, SizeFunction.Constant, 10f);
		return cm;
	}

	private static double Area(Mesh mesh) => Enumerable.Range(0, mesh.CellCount).Sum(c => Math.Abs(mesh.CellSimpleArea(c)));

	private static SlidingMesh Cells(params Point[][] cells)
	{
		var dm = new DynamicMesh();
		var nodes = new Dictionary<Point, int>();
		foreach (var cell in cells)
			dm.AddCellFromNodes(cell.Select(p => nodes.TryGetValue(p, out int n) ? n : nodes[p] = dm.AddNode(p)).ToList());
		return new SlidingMesh(dm);
	}

	[Theory]
	[InlineData(PatchType.TrianglePaver, 3)]
	[InlineData(PatchType.Quad, 4)]
	[InlineData(PatchType.Cartesian, 0)]
	public void EachRegionGeneratorTilesTheSquareAndExportsAMesh(PatchType patch, int sides)
	{
		var cm = Square(patch);
		IRegionGenerator gen = patch switch
		{
			PatchType.TrianglePaver => new TrianglePaver(cm, 0),
			PatchType.Quad => new HybridQuadPatch(cm, 0),
			_ => new CartesianPatch(cm, 0) { sizeFunctionU = new ConstantSizeFunction(10), sizeFunctionV = new ConstantSizeFunction(10) },
		};
		if (gen is TrianglePaver paver) paver.sizeFunction = paver.GetRegionSizeFunction();

		Mesh mesh = SlidingMesh.Merge(new[] { gen.Generate() }).ToMesh();

		Assert.True(mesh.IsValid() && mesh.SanityCheck());
		Assert.True(mesh.CellCount >= 100, $"{mesh.CellCount} cells");
		Assert.Equal(10000, Area(mesh), 6);
		Assert.Equal(-10000, mesh.Perimeter.Area, 6);   // counter-clockwise outline of the square
		if (sides > 0) Assert.All(mesh.Cells, c => Assert.Equal(sides, c.Faces.Count));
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
