using System.Text.Json;
using Geospatial.Vectors;
using Geospatial.Vectors.MeshTopology;
using Geospatial.Vectors.Topology;

namespace CSharpTests.Geospatial;

public class TopologyMeshTests
{
	/// <summary>
	/// A 100 x 100 square region of the given patch type, cell size 10, ready to mesh; with
	/// islandAndBreakline also an empty 20 x 20 region in its middle and a free arc from (10, 10) to
	/// (30, 20) inside it.
	/// </summary>
	private static Topology Square(PatchType patch, bool islandAndBreakline = false, float multipointPrecision = 0)
	{
		var topo = new Topology();
		void Ring(double x0, double x1)
		{
			int[] n = new int[4];
			topo.AddNode(x0, x0, out n[0]);
			topo.AddNode(x1, x0, out n[1]);
			topo.AddNode(x1, x1, out n[2]);
			topo.AddNode(x0, x1, out n[3]);
			for (int i = 0; i < 4; i++) topo.AddArc(n[i], n[(i + 1) % 4]);
		}
		Ring(0, 100);
		topo.AddRegionControlPoint(new Point(20, 80), out int cp);
		int island = -1;
		if (islandAndBreakline)
		{
			Ring(40, 60);
			topo.AddNode(10, 10, out int b0);
			topo.AddNode(30, 20, out int b1);
			topo.AddArc(b0, b1);
			topo.AddRegionControlPoint(new Point(50, 50), out island);
		}
		Assert.True(topo.Complete().Result);
		topo.EnsureMeshMetadataColumns();
		topo.SetControlPointData(cp, patch, SizeFunction.Constant, 10f, recipeSource: "Default()", multipointPrecision: multipointPrecision);
		if (island >= 0) topo.SetControlPointData(island, PatchType.Empty, SizeFunction.Constant, 10f);
		for (int a = 0; a < topo.Arcs.Count; a++) topo.SetArcConstantSize(a, 10f);
		return topo;
	}

	private static double Area(Mesh mesh) => Enumerable.Range(0, mesh.CellCount).Sum(c => Math.Abs(mesh.CellSimpleArea(c)));

	// Paver: arcs discretized by the global size function, then an advancing front of triangles.
	// Cartesian: a grid clipped ragged to the region, with the gap to its outline paved.
	[Theory]
	[InlineData(PatchType.TrianglePaver)]
	[InlineData(PatchType.Cartesian)]
	public void RegionWithAHoleAndABreaklineMeshesIntoCellsThatTileIt(PatchType patch)
	{
		var res = Square(patch, islandAndBreakline: true).BuildConceptualMesh(out ConceptualMesh cmesh, out Mesh mesh);

		Assert.True(res.Success, res.GetDiagnosticString());
		Assert.True(cmesh.CheckMesh(out _));
		Assert.True(mesh.IsValid() && mesh.SanityCheck());
		Assert.True(mesh.CellCount > 100, $"{mesh.CellCount} cells");
		Assert.Equal(100 * 100 - 20 * 20, Area(mesh), 6);
		Assert.Equal(-10000, mesh.Perimeter.Area, 6);   // the square's outline, counter-clockwise
		var breakline = new Segment(new Point(10, 10), new Point(30, 20));
		Assert.True(mesh.Faces.Count(f => breakline.DistanceToPoint(mesh.FacePoints[f.fpA].Point) < 1e-6 && breakline.DistanceToPoint(mesh.FacePoints[f.fpB].Point) < 1e-6) >= 2);
		var sides = mesh.Cells.Select(c => c.Faces.Count).ToList();
		if (patch == PatchType.TrianglePaver) Assert.All(sides, s => Assert.Equal(3, s));
		else Assert.Contains(4, sides);
	}

	[Fact]
	public void AnArcWithAnInvalidSizeIsReportedAndTheRunCarriesOn()
	{
		var topo = Square(PatchType.TrianglePaver);
		topo.SetArcConstantSize(0, 0f);

		var res = topo.BuildConceptualMesh(out ConceptualMesh _, out Mesh _);

		Assert.False(res.Success);
		Assert.Contains("Arc has invalid Constant Size property.", res.GetDiagnosticString());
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
		Assert.Equal(10000, Area(result), 6);
	}

	[Fact]
	public void AConceptualMeshKeepsItsFaceAndCellSettingsThroughJson()
	{
		var cmesh = new ConceptualMesh();
		var map = cmesh.AddCartesian(2, 2, new Point(0, 0), new Point(10, 10));
		int f = map[1, 0], c = map[1, 1];
		cmesh.FaceDiscretization[f] = new DiscretizeLine(2.5);
		cmesh.FaceNodeState[f] = FaceDiscretizationState.FIXED;
		cmesh.FaceHalfArcAngle[f] = new Duple<float>(1.5f, float.NaN);
		cmesh.CellRegionMetadata[c] = new MeshRegionMetadata(PatchType.Quad, SizeFunction.Constant, 10f);
		var json = JsonSerializer.Serialize(cmesh.SimpleRepr(), DynamicMesh.JsonOptions());

		var copy = ConceptualMesh.FromSimpleRepr(JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(json, DynamicMesh.JsonOptions())!);

		Assert.Equal(2.5, Assert.IsType<ConstantSizeFunction>(copy.FaceDiscretization[f].sizeFunction).size);
		Assert.Null(copy.FaceDiscretization[map[0, 1]]);
		Assert.Equal(FaceDiscretizationState.FIXED, copy.FaceNodeState[f]);
		Assert.Equal(new[] { 1.5f, float.NaN }, copy.FaceHalfArcAngle[f]);
		Assert.Equal(PatchType.Quad, copy.CellRegionMetadata[c].PatchType);
	}

	[Fact]
	public void ConstraintCrossingLossIsScaledOnceAndTheLengthTermNotAtAll()
	{
		var dm = new DynamicMesh();
		var map = dm.AddCartesian(3, 3, new Point(0, 0), new Point(20, 20));
		var mesh = new SlidingMesh(dm);
		for (int f = 0; f < mesh.FaceCount; f++) mesh.FaceTargetLength[f] = 5f;
		int centre = map[2, 2];
		var line = new Polyline();
		line.Add(-5, 5);
		line.Add(25, 5);
		mesh.NodeConstraints[centre] = (ConstraintState)mesh.constraints.Add(line);
		var metric = new MinimizeConstraintIntersections(mesh, new ConceptualMesh()) { scaleLossFactor = 1 };

		// Four faces twice their target length, and the tie to (10, 0) crossed at its middle: 0.25 * 10^2 / 10^2.
		Assert.Equal(4 * Math.Log(2) * Math.Log(2) + 0.25, metric.NodeLoss(centre, new Point(10, 10)), 9);
	}
}
