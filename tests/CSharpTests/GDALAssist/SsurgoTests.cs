/*
 * Builds a small soil survey geodatabase with ogr2ogr from CSV tables and GeoJSON polygons, then
 * reads it through SSURGO. The tables are linked by key: mukey joins map units to components,
 * cokey joins components to horizons, and chkey joins horizons to texture groups.
 */
using Geospatial.GDALAssist;
using Geospatial.GDALAssist.Vectors.SSURGO;
using Geospatial.Vectors;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class SsurgoTests
{
	public SsurgoTests() => GDALSetup.InitializeMultiplatform();

	/// <summary>Writes a soil survey geodatabase folder: map unit polygons and the linked tables.</summary>
	static string WriteSurvey(string dir)
	{
		string gdb = Path.Combine(dir, "soils.gdb");
		// The .csvt file beside each CSV gives OGR the column types, so keys stay strings and the
		// percentages and depths are read as integers.
		void Table(string name, string header, string types, params string[] rows)
		{
			string csv = Path.Combine(dir, name + ".csv");
			File.WriteAllLines(csv, rows.Prepend(header));
			File.WriteAllText(Path.ChangeExtension(csv, ".csvt"), types);
			// The first table creates the geodatabase, and each table after it is added with
			// -update.
			GdalInputs.Run("ogr2ogr", "-f OpenFileGDB " + (Directory.Exists(gdb) ? "-update " : "") + "\"" + gdb + "\" \"" + csv + "\"");
		}
		Table("mapunit", "mukey,musym", "\"String\",\"String\"", "\"100\",\"Ab\"", "\"200\",\"Cd\"");
		Table("muaggatt", "mukey,hydgrpdcd", "\"String\",\"String\"", "\"100\",\"B\"", "\"200\",\"D\"");
		Table("component", "mukey,cokey,compname,comppct_r", "\"String\",\"String\",\"String\",\"Integer\"", "\"100\",\"c1\",\"Loam\",85", "\"200\",\"c2\",\"Clay\",90");
		Table("chorizon", "cokey,chkey,hzname,hzdept_r,hzdepb_r", "\"String\",\"String\",\"String\",\"Integer\",\"Integer\"", "\"c1\",\"h1\",\"A\",0,20", "\"c1\",\"h2\",\"B\",20,60");
		Table("chtexturegrp", "chtgkey,chkey,texdesc,rvindicator,texture", "\"String\",\"String\",\"String\",\"String\",\"String\"", "\"t1\",\"h1\",\"Loam\",\"Yes\",\"L\"");
		File.WriteAllText(Path.Combine(dir, "mu.geojson"), """
			{"type":"FeatureCollection","features":[
			{"type":"Feature","properties":{"mukey":"100"},"geometry":{"type":"MultiPolygon","coordinates":[[[[0,0],[10,0],[10,10],[0,10],[0,0]]]]}},
			{"type":"Feature","properties":{"mukey":"200"},"geometry":{"type":"MultiPolygon","coordinates":[[[[50,0],[60,0],[60,10],[50,10],[50,0]]]]}}]}
			""");
		// The polygons go into a layer named MUPOLYGON with EPSG 32615 assigned.
		GdalInputs.Run("ogr2ogr", "-f OpenFileGDB -update -nln MUPOLYGON -a_srs EPSG:32615 \"" + gdb + "\" \"" + Path.Combine(dir, "mu.geojson") + "\"");
		return gdb;
	}

	[Fact]
	public void ReadsPolygonsAndTheLinkedMapUnitTables()
	{
		string dir = GdalInputs.NewFolder();
		using (var soils = new SSURGO(WriteSurvey(dir)))
		{
			// The extent is given as minimum x, maximum x, minimum y, maximum y, and it covers the
			// square from 0 to 10 but not the one from 50 to 60.
			var polygons = soils.GetPolygons(new Extent(-1, 20, -1, 20));
			Assert.Single(polygons);
			// That square is 10 × 10, giving an area of 100.
			Assert.Equal(100, polygons[0][0].ComputeArea(), 6);

			var units = soils.ReadMapUnitTableComplete();
			var loam = units.FindByKey("100").Single();
			Assert.Equal(("Ab", "B"), (loam.Symbol, loam.HydrologicSoilGroup));
			var component = loam.Components.Single();
			Assert.Equal(("Loam", 85), (component.Name, component.RelativeCompositionPercentage));
			// Horizons A and B both carry cokey c1, so both belong to the Loam component.
			Assert.Equal(new[] { "A", "B" }, component.Horizons.Select(h => h.Name));
			Assert.Equal("L", component.Horizons[0].TextureGroups.Single().Texture);
		}
		Directory.Delete(dir, true);
	}
}
