/*
 * Builds a mesh of nine cells in a 30 by 30 square and saves it under "Area 1" with a timestamp.
 * The test checks that the stored mesh exists and is current for that timestamp. It then reads the
 * mesh back and compares cell count, face count and total cell area. An area name not in the file
 * yields TargetMissing instead of throwing.
 */
using Geospatial.IO.Vectors;
using Geospatial.Vectors;
using H5Assist;

namespace CSharpTests.GeospatialIO;

public class MeshHdfTests
{
	[Fact]
	public void MeshSavedToHdfReadsBackWithItsCellsAndFaces()
	{
		var centers = new List<Point>();
		// The centres sit at 5, 15 and 25 on each axis, one in the middle of each 10 by 10 block
		// of the square.
		for (int i = 0; i < 3; i++)
			for (int j = 0; j < 3; j++)
				centers.Add(new Point(5 + 10 * i, 5 + 10 * j));
		var square = new Polygon(new[] { new Point(0, 0), new Point(30, 0), new Point(30, 30), new Point(0, 30) });
		Mesh mesh = MeshFactory.CreateMesh(square, centers);

		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		using (var hw = new H5Writer(fn))
			Assert.True(MeshReader.SaveMesh(mesh, hw, "Area 1", "01Jan2024 00:00:00"));

		using (var hr = new H5Reader(fn))
			Assert.True(MeshReader.ExistsAndIsCurrent(hr, "Area 1", "01Jan2024 00:00:00"));
		Mesh back = MeshReader.FromHDF5(fn, "Area 1");
		Assert.Equal(MeshStatus.CompleteWithGeometry, back.MeshCompletionState);
		Assert.Equal(mesh.NonVirtualCellCount, back.NonVirtualCellCount);
		Assert.Equal(mesh.Faces.Count, back.Faces.Count);
		// The nine cell polygons tile the square, so their areas sum to 30 * 30 = 900, checked to
		// 3 decimal places.
		Assert.Equal(900, Enumerable.Range(0, back.NonVirtualCellCount).Sum(c => back.CellPolygonArea(c)), 3);
		Assert.Equal(MeshStatus.TargetMissing, MeshReader.FromHDF5(fn, "Area 2").MeshCompletionState);
		File.Delete(fn);
	}
}
