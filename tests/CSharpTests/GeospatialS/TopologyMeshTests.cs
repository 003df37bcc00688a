using Geospatial.Vectors;
using Geospatial.Vectors.MeshTopology;
using Geospatial.Vectors.Topology;

namespace CSharpTests.GeospatialS;

public class TopologyMeshTests
{
	/// <summary>A 100 x 100 square region of the given patch type, cell size 10, ready to mesh.</summary>
	private static Topology Square(PatchType patch, float multipointPrecision = 0)
	{
		var topo = new Topology();
		int[] n = new int[4];
		topo.AddNode(0, 0, out n[0]);
		topo.AddNode(100, 0, out n[1]);
		topo.AddNode(100, 100, out n[2]);
		topo.AddNode(0, 100, out n[3]);
		for (int i = 0; i < 4; i++) topo.AddArc(n[i], n[(i + 1) % 4]);
		topo.AddRegionControlPoint(new Point(50, 50), out int cp);
		Assert.True(topo.Complete().Result);
		topo.EnsureMeshMetadataColumns();
		topo.SetControlPointData(cp, patch, SizeFunction.Constant, 10f, multipointPrecision: multipointPrecision);
		for (int a = 0; a < topo.Arcs.Count; a++) topo.SetArcConstantSize(a, 10f);
		return topo;
	}

	// Paver: arcs discretized by the global size function, then an advancing front of triangles.
	// Cartesian: a grid clipped ragged to the region, with the gap to its outline paved.
	[Theory]
	[InlineData(PatchType.TrianglePaver)]
	[InlineData(PatchType.Cartesian)]
	public void SquareRegionMeshesIntoCellsThatTileIt(PatchType patch)
	{
		var res = Square(patch).BuildConceptualMesh(out ConceptualMesh cmesh, out Mesh mesh);

		Assert.True(res.Success, res.GetDiagnosticString());
		Assert.True(cmesh.CheckMesh(out _));
		Assert.True(mesh.IsValid() && mesh.SanityCheck());
		Assert.True(mesh.CellCount > 100, $"{mesh.CellCount} cells");
		Assert.Equal(10000, Enumerable.Range(0, mesh.CellCount).Sum(c => Math.Abs(mesh.CellSimpleArea(c))), 6);
		Assert.Equal(-10000, mesh.Perimeter.Area, 6);   // the square's outline, counter-clockwise
		var sides = mesh.Cells.Select(c => c.Faces.Count).ToList();
		if (patch == PatchType.TrianglePaver) Assert.All(sides, s => Assert.Equal(3, s));
		else Assert.Contains(4, sides);
	}

	[Fact]
	public void MultipointConflictsOfAQuadPatchAreClearedAndMeshedAgain()
	{
		var topo = Square(PatchType.Quad, multipointPrecision: 2f);
		topo.BuildConceptualMesh(out ConceptualMesh cmesh);
		topo.BuildMesh(cmesh, out SlidingMesh[] parts);
		var mesh = SlidingMesh.Merge(parts);

		Assert.True(new RepairMultipointConflicts(mesh, cmesh).Process());

		Mesh result = SlidingMesh.Merge(new[] { mesh }).ToMesh();
		Assert.True(result.IsValid() && result.SanityCheck());
		Assert.Equal(10000, Enumerable.Range(0, result.CellCount).Sum(c => Math.Abs(result.CellSimpleArea(c))), 6);
	}
}
