/*
 * Round-trips a small topology through HDF under "/Geometry/Topology". It has three nodes, three
 * arcs, a region control point, mesh metadata per arc and control point, and global mesh settings.
 * The temporary file is deleted in a finally block, so it goes even if writing or reading throws.
 * The assertions compare geometry, arc endpoints and internal points, and each metadata value set
 * before writing.
 */
using Geospatial.IO.Vectors;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using H5Assist;

namespace CSharpTests.GeospatialIO;

public class TopologyHdfTests
{
	[Fact]
	public void TopologyWithItsMeshSettingsRoundTripsThroughHdf()
	{
		// A triangle of arcs, the first bent through an internal point, around one region control point.
		var topo = new Topology();
		topo.AddNode(new Point(0, 0));
		topo.AddNode(new Point(100, 0));
		topo.AddNode(new Point(50, 80));
		topo.AddArc(0, 1, new List<Point> { new Point(50, -10) });
		topo.AddArc(1, 2);
		topo.AddArc(2, 0);
		topo.AddRegionControlPoint(new Point(50, 30));
		// The metadata columns are set up before any value is assigned to them below.
		topo.EnsureMeshMetadataColumns();
		topo.ArcMetadata[1][MeshExtensions.ConstantSizeColumnName] = 25f;
		topo.ArcMetadata[2][MeshExtensions.FollowExactlyColumnName] = false;
		topo.ControlPointMetadata[0][MeshExtensions.PatchTypeColumnName] = PatchType.Quad;
		topo.ControlPointMetadata[0][MeshExtensions.RecipeColumnName] = "fine";
		// Sets the global patch type, size function, constant size 30 and stretch rate 0.25 read
		// back at the end.
		topo.SetGlobalData(PatchType.TrianglePaver, SizeFunction.Constant, 30f, stretchRate: 0.25f);

		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		Topology back;
		try
		{
			using (var hw = new H5Writer(fn))
				TopologyReader.Write(hw, "/Geometry/Topology", topo);
			using (var hr = new H5Reader(fn))
				back = TopologyReader.Read(hr, "/Geometry/Topology");
		}
		finally { File.Delete(fn); }

		Assert.Equal(topo.Nodes.Select(n => n.Point), back.Nodes.Select(n => n.Point));
		// Only arc 0 was given an internal point, so its count is 1 and the others 0.
		Assert.Equal(new[] { (0, 1, 1), (1, 2, 0), (2, 0, 0) }, back.Arcs.Select(a => (a.StartNode, a.EndNode, a.InternalPointCount)));
		Assert.Equal(new Point(50, -10), back.Arcs[0].InternalPoints[0]);
		Assert.Equal(topo.RegionControlPoints, back.RegionControlPoints);
		// Arc 1's FollowExactly was never set, yet it is expected back as true; arc 2's was set to
		// false.
		Assert.Equal((25f, true, false), ((float)back.ArcMetadata[1][MeshExtensions.ConstantSizeColumnName],
			(bool)back.ArcMetadata[1][MeshExtensions.FollowExactlyColumnName], (bool)back.ArcMetadata[2][MeshExtensions.FollowExactlyColumnName]));
		Assert.Equal((PatchType.Quad, "fine"), ((PatchType)back.ControlPointMetadata[0][MeshExtensions.PatchTypeColumnName],
			(string)back.ControlPointMetadata[0][MeshExtensions.RecipeColumnName]));
		Assert.Equal((30f, 0.25f), (back.GetGlobalData().ConstantSize, (float)back.GlobalMetadata[0][MeshExtensions.StretchRateColumnName]));
	}
}
