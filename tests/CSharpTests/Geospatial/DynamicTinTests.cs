using Geospatial.Vectors;
using Geospatial.Vectors.MeshTopology;
using static CSharpTests.Geospatial.ConstrainedTinTests;

namespace CSharpTests.Geospatial;

public class DynamicTinTests
{
	[Fact]
	public void RetriangulatedBreaklineIsOneConstrainedDelaunayEdge()
	{
		// The ends of the two short lines sit just above and below y = 5, so the plain Delaunay
		// TIN joins them across the long breakline.
		var f = new DynamicTINFactory<NativePredicates>();
		f.AddPerimeter(Rect(0, 0, 10, 10));
		f.AddBreaklines(new[] { Line(1, 5, 9, 5), Line(5, 5.3, 5.5, 8), Line(5, 4.7, 5.5, 2) });
		Tin tin = f.ComputeTIN();

		Assert.Equal(8 + 4 + 6, tin.PointCount);
		int a = IndexOf(tin, 1, 5), b = IndexOf(tin, 9, 5);
		Assert.True(f.IsConstrained(a, b, out bool isPerimeter, out int idx));
		Assert.False(isPerimeter);
		Assert.Equal(0, idx);
		Assert.False(tin.FindEdge(a, b, false).IsNull());
		Assert.True(f.CheckDelaunay());
		double live = Enumerable.Range(0, tin.TriangleCount).Where(t => !tin.TriangleDefinition[t].IsDeleted).Sum(t => Math.Abs(tin.Triangles[t].Area));
		Assert.Equal(100, live, 6);

		// Released, the edge flips back to the Delaunay diagonal between the two short lines.
		int t = -1;
		f.UnconstrainEdge(a, b, ref t);
		Assert.True(tin.FindEdge(a, b, false).IsNull());
		Assert.False(tin.FindEdge(IndexOf(tin, 5, 5.3), IndexOf(tin, 5, 4.7), false).IsNull());
		Assert.True(f.CheckDelaunay());
		Assert.Throws<DynamicMeshException>(() => f.UnconstrainEdge(a, b, ref t));
	}

	[Fact]
	public void InsertedPointIsDeletedAgainLeavingADelaunayTin()
	{
		var f = new DynamicTINFactory<NativePredicates>();
		f.AddPerimeter(Rect(0, 0, 10, 10));
		Tin tin = f.ComputeTIN();
		int triangles = Enumerable.Range(0, tin.TriangleCount).Count(i => !tin.TriangleDefinition[i].IsDeleted);

		int t = 0;
		Assert.True(f.DynInsertPoint(new Point(4, 6), ref t, false, out int p));
		Assert.False(f.DynInsertPoint(new Point(4, 6.0001), ref t, false, out int same));
		Assert.Equal(p, same);
		f.DynDeletePoint(p, ref t);

		Assert.True(f.CheckDelaunay());
		Assert.Equal(triangles, Enumerable.Range(0, tin.TriangleCount).Count(i => !tin.TriangleDefinition[i].IsDeleted));
		// A perimeter corner has constrained edges and can't be deleted.
		Assert.Throws<DynamicMeshException>(() => f.DynDeletePoint(IndexOf(tin, 0, 0), ref t));
	}
}
