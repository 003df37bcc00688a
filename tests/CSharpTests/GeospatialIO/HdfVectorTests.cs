/*
 * Round-trips polygons and attribute-mapped metadata through one HDF file. The polygons are
 * written under "/Areas/Polygon" and the SurveyInfo properties as metadata on "/Areas". The writer
 * is closed before an H5Reader reads both back into a fresh SurveyInfo.
 */
using Geospatial.IO;
using Geospatial.IO.ORM;
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;

namespace CSharpTests.GeospatialIO;

public class HdfVectorTests
{
	/// <summary>
	/// Each property is tagged with the name it is stored under. Together they cover string, int,
	/// Extent and RasterDefinition values.
	/// </summary>
	public class SurveyInfo
	{
		[Metadata("Title")] public string Title { get; set; }
		[Metadata("Count")] public int Count { get; set; }
		[Metadata("Bounds")] public Extent Bounds { get; set; }
		[Metadata("Grid")] public RasterDefinition Grid { get; set; }
	}

	[Fact]
	public void PolygonsAndMetadataRoundTripThroughHdf()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		var square = new Polygon(new[] { new Point(0, 0), new Point(4, 0), new Point(4, 4), new Point(0, 4) });
		var triangle = new Polygon(new[] { new Point(10, 10), new Point(12, 10), new Point(11, 13) });
		// The bounds are given as min X, max X, min Y, max Y, which is why MaxY reads back as 13.
		var info = new SurveyInfo { Title = "Levee", Count = 2, Bounds = new Extent(0, 12, 0, 13), Grid = new RasterDefinition(new Point(10, 20), 2, 5, 6) };
		// The using block closes the writer, so the file is complete before it is reopened for
		// reading.
		using (var hw = new H5Writer(fn))
		{
			HDF5VectorReader.Write(hw, new List<Polygon> { square, triangle }, "/Areas/Polygon");
			H5Metadata.Write(info, hw, "/Areas");
		}

		var back = new SurveyInfo();
		using (var hr = new H5Reader(fn))
		{
			var polygons = HDF5VectorReader.ReadPolygons(hr, "/Areas/Polygon");
			Assert.Equal(new[] { 4, 3 }, polygons.Select(p => p.PointCount));
			Assert.Equal(new Point(11, 13), polygons[1].Points[2]);
			// Read fills the instance passed in and reports true when the metadata is found.
			Assert.True(H5Metadata.Read(back, hr, "/Areas"));
		}
		Assert.Equal("Levee", back.Title);
		Assert.Equal(2, back.Count);
		Assert.Equal(13, back.Bounds.MaxY);
		Assert.Equal(info.Grid.Extent, back.Grid.Extent);
		File.Delete(fn);
	}
}
