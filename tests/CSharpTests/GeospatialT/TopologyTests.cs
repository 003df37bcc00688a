using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Topo = Geospatial.Vectors.Topology.Topology;

namespace CSharpTests.GeospatialT;

public class TopologyTests
{
	// Two squares side by side sharing the arc x = 10; one control point in each.
	private static Topo TwoSquares()
	{
		var topo = new Topo();
		foreach (var (x, y) in new[] { (0, 0), (10, 0), (20, 0), (20, 10), (10, 10), (0, 10) })
			topo.AddNode(x, y);
		topo.AddArc(0, 1); topo.AddArc(1, 2); topo.AddArc(2, 3); topo.AddArc(3, 4);
		topo.AddArc(4, 5); topo.AddArc(5, 0); topo.AddArc(1, 4);
		topo.AddRegionControlPoint(new Point(5, 5));
		topo.AddRegionControlPoint(new Point(15, 5));
		return topo;
	}

	[Fact]
	public void CompleteFindsOneRegionPerFace()
	{
		var topo = TwoSquares();
		var res = topo.Complete();

		Assert.True(res.Result);
		Assert.Equal(2, topo.CompletedRegions.Count);
		Assert.True(topo.HitTestRegion(new Point(15, 2), out _, out int rgn));
		Assert.Equal(100, Math.Abs(topo.GetRegionOuterRingPolygon(rgn).Area), 6);
	}

	[Fact]
	public void MeshIsBuiltFromTheRegions()
	{
		var topo = TwoSquares();
		topo.EnsureMeshMetadataColumns();
		topo.SetControlPointData(0, PatchType.Quad, SizeFunction.Constant, 2f);
		topo.SetControlPointData(1, PatchType.Quad, SizeFunction.Constant, 2f);
		for (int i = 0; i < topo.Arcs.Count; i++) topo.SetArcConstantSize(i, 2f);
		Assert.True(topo.Complete().Result);

		var meshRes = topo.BuildConceptualMesh(out _, out Mesh mesh);

		Assert.True(meshRes.Success, meshRes.GetDiagnosticString());
		Assert.Equal(50, mesh.CellCount);
		Assert.Equal(200, Enumerable.Range(0, mesh.CellCount).Sum(c => Math.Abs(mesh.CellPolygon(c).Area)), 3);
	}

	[Fact]
	public void ImportedLinesBecomeArcsSplitWhereTheyCross()
	{
		// A plus sign inside a square: nodes at the crossing and where the plus meets the square.
		var topo = new Topo();
		topo.ImportPolylines(new[]
		{
			new Polyline(new[] { new Point(0, 5), new Point(10, 5) }),
			new Polyline(new[] { new Point(5, 0), new Point(5, 10) }),
			new Polygon(new[] { new Point(0, 0), new Point(10, 0), new Point(10, 10), new Point(0, 10), new Point(0, 0) }),
		}, new TopologyHelpers.TopologyImportOptions());

		Assert.Equal(5, topo.Nodes.Count);
		Assert.Equal(8, topo.Arcs.Count);
		Assert.Contains(topo.Nodes, n => n.Point.X == 5 && n.Point.Y == 5);
		Assert.True(topo.Complete().Result);
		Assert.Equal(4, topo.CompletedRegions.Count);
	}

	[Fact]
	public void ArcLeftOutsideEveryRegionIsReportedAndTheRegionsStay()
	{
		var topo = TwoSquares();
		topo.AddNode(30, 5);
		topo.AddArc(3, 6);

		var res = topo.Complete();

		Assert.False(res.Result);
		Assert.Contains(res.Messages, m => m.ToString() == "Arc 7 is outside of all regions.");
		Assert.Equal(2, topo.CompletedRegions.Count);
	}
}
