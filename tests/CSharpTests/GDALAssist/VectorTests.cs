using Geospatial.GDALAssist;
using Geospatial.GDALAssist.Vectors;
using Geospatial.Vectors;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class VectorTests
{
	public VectorTests() => GDALSetup.InitializeMultiplatform();

	/// <summary>Two parcels in UTM 15 (WGS84), outer rings clockwise; the second has a hole.</summary>
	const string Parcels = """
		{"type":"FeatureCollection","features":[
		{"type":"Feature","properties":{"name":"a","code":1,"area":100.5},"geometry":{"type":"Polygon","coordinates":[[[0,0],[0,10],[10,10],[10,0],[0,0]]]}},
		{"type":"Feature","properties":{"name":"b","code":2,"area":3600.0},"geometry":{"type":"Polygon","coordinates":[[[100,0],[100,60],[160,60],[160,0],[100,0]],[[120,20],[130,20],[130,30],[120,30],[120,20]]]}}]}
		""";

	[Fact]
	public void ReadsLayersFieldsPolygonsAndQueries()
	{
		string dir = GdalInputs.NewFolder();
		File.WriteAllText(Path.Combine(dir, "in.geojson"), Parcels);
		string gpkg = Path.Combine(dir, "parcels.gpkg");
		GdalInputs.Run("ogr2ogr", "-f GPKG -nln parcels -nlt MULTIPOLYGON -a_srs EPSG:32615 \"" + gpkg + "\" \"" + Path.Combine(dir, "in.geojson") + "\"");

		using (var ds = new VectorDataset(gpkg))
		{
			Assert.Equal(new[] { "parcels" }, ds.GetLayerNames());
			using var lyr = ds.GetLayer("parcels");
			Assert.Equal(VectorType.PolygonCollection, lyr.GetGeometryType());
			Assert.Equal(2L, lyr.GetFeatureCount());
			Assert.True(lyr.GetProjection().IsEqual(new EPSGProjection(32615)));
			var fields = lyr.GetAllFields().ToDictionary(f => f.Key, f => f.Value);
			Assert.Equal((typeof(string), typeof(int), typeof(double)), (fields["name"], fields["code"], fields["area"]));

			var table = lyr.GetTable(true);
			Assert.Equal(2, table.Rows.Count);
			Assert.Equal(3600.0, table.Rows[1]["area"]);
			var holed = (ComplexPolygonCollection)table.Rows[1]["Feature"];
			Assert.Equal(2, holed.Single().Rings.Count);

			var nearFirst = lyr.ReadFeaturesAsPolygonCollections(new Extent(-5, 20, -5, 20));
			Assert.Single(nearFirst);

			using var query = ds.ExecuteSQL("SELECT name FROM parcels WHERE code = 2");
			Assert.Equal("b", query.GetTable(false).Rows[0]["name"]);
		}
		Directory.Delete(dir, true);
	}

	[Fact]
	public void TableReadsWithADateFieldAndAFeatureWithoutGeometry()
	{
		string dir = GdalInputs.NewFolder();
		File.WriteAllText(Path.Combine(dir, "in.geojson"), """
			{"type":"FeatureCollection","features":[
			{"type":"Feature","properties":{"name":"a","built":"2020-05-01"},"geometry":{"type":"Polygon","coordinates":[[[0,0],[0,10],[10,10],[10,0],[0,0]]]}},
			{"type":"Feature","properties":{"name":"b","built":"2021-06-02"},"geometry":null}]}
			""");
		string gpkg = Path.Combine(dir, "parcels.gpkg");
		GdalInputs.Run("ogr2ogr", "-f GPKG -nln parcels -nlt POLYGON -a_srs EPSG:32615 \"" + gpkg + "\" \"" + Path.Combine(dir, "in.geojson") + "\"");

		using (var ds = new VectorDataset(gpkg))
		using (var lyr = ds.GetLayer("parcels"))
		{
			var table = lyr.GetTable(true);
			Assert.Equal(new object[] { "a", "b" }, table.Rows.Cast<System.Data.DataRow>().Select(r => r["name"]));
			Assert.IsType<ComplexPolygon>(table.Rows[0]["Feature"]);
			Assert.Equal(DBNull.Value, table.Rows[1]["Feature"]);
		}
		Directory.Delete(dir, true);
	}
}
