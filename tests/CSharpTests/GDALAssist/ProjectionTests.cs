/*
 * Builds the same UTM coordinate system from EPSG, WKT and an ESRI .prj file and checks that all
 * three compare equal, then checks that a geographic PROJ.4 system differs from them.
 */
using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class ProjectionTests
{
	[Fact]
	public void EpsgWktProj4AndEsriPrjDescribeTheSameSystem()
	{
		var utm = new EPSGProjection(26915);
		Assert.True(utm.IsProjected());
		Assert.Equal("Meters", utm.GetHorizDatumUnits());
		Assert.Equal(SRSValidation.Valid, utm.IsValid());
		Assert.Contains("+zone=15", utm.GetProj4());

		Assert.True(new WKTProjection(utm.GetWKT()).IsEqual(utm));

		string dir = Directory.CreateTempSubdirectory().FullName;
		string prj = Path.Combine(dir, "utm.prj");
		utm.ExportEsri(prj);
		var esri = Projection.FromFile(prj);
		Assert.IsType<ESRIProjection>(esri);
		Assert.True(esri.IsEqual(utm));
		// A projection read from a .prj file is passed to the tools as ESRI:: followed by the
		// quoted file path.
		Assert.Equal("ESRI::\"" + prj + "\"", esri.GetCommandLineString());

		var geographic = new Proj4Projection("+proj=longlat +datum=WGS84 +no_defs");
		Assert.True(geographic.IsGeographic());
		Assert.Equal("Degrees", geographic.GetHorizDatumUnits());
		Assert.False(geographic.IsEqual(utm));
		Directory.Delete(dir, true);
	}
}
