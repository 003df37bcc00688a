using System.Globalization;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Topo = Geospatial.Vectors.Topology.Topology;

namespace CSharpTests.Geospatial;

public class TopologyTests
{
	// Two squares side by side sharing the arc x = 10; one control point in each, or only in the
	// left one.
	private static Topo TwoSquares(bool rightControlPoint = true)
	{
		var topo = new Topo();
		foreach (var (x, y) in new[] { (0, 0), (10, 0), (20, 0), (20, 10), (10, 10), (0, 10) })
			topo.AddNode(x, y);
		topo.AddArc(0, 1); topo.AddArc(1, 2); topo.AddArc(2, 3); topo.AddArc(3, 4);
		topo.AddArc(4, 5); topo.AddArc(5, 0); topo.AddArc(1, 4);
		topo.AddRegionControlPoint(new Point(5, 5));
		if (rightControlPoint) topo.AddRegionControlPoint(new Point(15, 5));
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
		topo.SetControlPointData(0, PatchType.TrianglePaver, SizeFunction.Constant, 2f);
		topo.SetControlPointData(1, PatchType.Quad, SizeFunction.Constant, 2f);
		for (int i = 0; i < topo.Arcs.Count; i++) topo.SetArcConstantSize(i, 2f);
		Assert.True(topo.Complete().Result);

		var meshRes = topo.BuildConceptualMesh(out _, out Mesh mesh);

		Assert.True(meshRes.Success, meshRes.GetDiagnosticString());
		// 25 quads of 2 x 2 on the right; more, smaller triangles on the left.
		Assert.True(mesh.CellCount > 50, $"{mesh.CellCount} cells");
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
	public void CrossingAndCoincidentElementsAreReported()
	{
		var topo = TwoSquares();
		// An arc across the shared arc x = 10 with no node where they cross, a node on top of
		// node 0, and an arc lying along arc 0.
		topo.AddNode(5, 3); topo.AddNode(15, 3); topo.AddNode(0, 0);
		topo.AddArc(6, 7);
		topo.AddArc(8, 1);

		var messages = topo.Complete().Messages.Select(m => m.ToString()).ToList();

		Assert.Contains(messages, m => m is "Arc 6 intersects arc 7." or "Arc 7 intersects arc 6.");
		Assert.Contains("Node 0 is coincident with node 8.", messages);
		Assert.Contains(messages, m => m is "Arc 0 overlaps Arc 8." or "Arc 8 overlaps Arc 0.");
	}

	[Fact]
	public void FillingARegionWithoutAControlPointAddsOneAndReportsIt()
	{
		var topo = TwoSquares(rightControlPoint: false);
		topo.Complete();
		int right = Enumerable.Range(0, 2).Single(r => topo.CompletedRegions[r].ControlPointIndex < 0);

		topo.FillRegionsWithNoControlPoints(out var added);

		Assert.Equal(new[] { 1 }, added);
		Assert.Equal(new[] { 1 }, topo.CompletedRegions[right].ControlPointIndices);
	}

	[Fact]
	public void CloneFindsItsRegionsAndTheirPolygons()
	{
		var topo = TwoSquares();
		Assert.True(topo.Complete().Result);
		// A target that already cached the polygon of its own, larger region 0.
		var target = new Topo();
		foreach (var (x, y) in new[] { (0, 0), (50, 0), (50, 50), (0, 50) })
			target.AddNode(x, y);
		target.AddArc(0, 1); target.AddArc(1, 2); target.AddArc(2, 3); target.AddArc(3, 0);
		target.AddRegionControlPoint(new Point(25, 25));
		Assert.True(target.Complete().Result);
		Assert.Equal(2500, Math.Abs(target.GetRegionOuterRingPolygon(0).Area), 6);

		foreach (var clone in new[] { topo.Clone(), topo.Clone(target) })
		{
			Assert.True(clone.HitTestRegion(new Point(15, 2), out _, out int rgn));
			Assert.Equal(100, Math.Abs(clone.GetRegionOuterRingPolygon(0).Area), 6);
			Assert.True(clone.GetRegionOuterRingPolygon(rgn).Contains(new Point(15, 2)));
		}
	}

	[Fact]
	public void MeshMetadataOfARegionWithoutAControlPointReadsBack()
	{
		var topo = TwoSquares(rightControlPoint: false);
		topo.Complete();
		topo.EnsureMeshMetadataColumns();
		topo.SetControlPointData(0, PatchType.Quad, SizeFunction.Constant, 2f);
		var stream = new MemoryStream();
		topo.StreamOut(new BinaryWriter(stream));

		var copy = new Topo();
		stream.Position = 0;
		copy.StreamIn(new BinaryReader(stream));

		Assert.Equal(2, copy.CompletedRegions.Count);
		int left = Enumerable.Range(0, 2).Single(r => copy.CompletedRegions[r].ControlPointIndex == 0);
		Assert.Equal(PatchType.Quad, copy.GetRegionData(left).PatchType);
	}

	[Fact]
	public void RecipeNumbersReadTheSameInEveryCultureAndAMissingValueFails()
	{
		var culture = CultureInfo.CurrentCulture;
		try
		{
			CultureInfo.CurrentCulture = new CultureInfo("de-DE");
			Assert.True(TopologyRecipe.TryParse("Merge(threshold=0.75)", out TopologyRecipe recipe));
			Assert.Equal(0.75, Assert.IsType<MergeStep>(Assert.Single(recipe.Steps)).threshold);
		}
		finally
		{
			CultureInfo.CurrentCulture = culture;
		}
		Assert.False(TopologyRecipe.TryParse("Merge(threshold=)", out TopologyRecipe bad));
		Assert.False(bad.Valid);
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

public class LabelPointTests
{
	[Fact]
	public void LabelPointIsTheInsidePointFarthestFromTheEdges()
	{
		// An L of 10-wide arms: the largest circle sits in the corner, touching both outer walls
		// and the inner corner, radius 10√2 / (1 + √2).
		var l = new Polygon(new[] { new Point(0, 0), new Point(30, 0), new Point(30, 10), new Point(10, 10), new Point(10, 30), new Point(0, 30) });
		var p = l.BestLabelPoint(0, 0.01);
		Assert.True(l.Contains(p));
		double r = 10 * Math.Sqrt(2) / (1 + Math.Sqrt(2));
		Assert.InRange(l.Segments.Min(s => s.DistanceToPoint(p, out _)), r - 0.02, r + 0.02);

		// A square with a square hole in its middle: the point stays out of the hole.
		var outer = new Polygon(new[] { new Point(0, 0), new Point(0, 30), new Point(30, 30), new Point(30, 0) });
		var hole = new Polygon(new[] { new Point(10, 10), new Point(20, 10), new Point(20, 20), new Point(10, 20) });
		Assert.True(ComplexPolygon.TryCreateComplexPolygon(new[] { outer, hole }, out var ring));
		var q = ring.BestLabelPoint(0, 0.01);
		Assert.True(outer.Contains(q) && !hole.Contains(q));
	}
}
