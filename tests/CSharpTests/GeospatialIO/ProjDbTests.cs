using Geospatial.GDALAssist;
using Geospatial.IO;
using Geospatial.Vectors;

namespace CSharpTests.GeospatialIO;

public class ProjDbTests
{
	[Fact]
	public void ProjDbFindsAliasesByNameAndAreasAroundAPoint()
	{
		GDALSetup.InitializeMultiplatform();
		using var db = new ProjDBReader();
		var aliases = db.SearchProjectionBySubstring("NAD83 / UTM zone 15N", 10).ToList();
		Assert.InRange(aliases.Count, 1, 10);
		Assert.Contains(aliases, a => a.code == 32165 && a.auth_name == "EPSG");
		// St. Louis lies in the onshore CONUS area, which the extent table names south, north, west, east.
		var areas = db.SearchProjectionByLocation(new Point(-90.2, 38.6)).ToList();
		Assert.Contains(areas, a => a.Name == "USA - CONUS - onshore" && a.Extent.MinX < -124 && a.Extent.MaxY > 49);
		Assert.DoesNotContain(areas, a => a.Name.StartsWith("World"));
	}
}
