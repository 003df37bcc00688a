using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class KmlTests
{
	public KmlTests() => GDALSetup.InitializeMultiplatform();

	[Fact]
	public void GmlBecomesStyledKmlAndKmlFilesCombine()
	{
		string dir = GdalInputs.NewFolder();
		File.WriteAllText(Path.Combine(dir, "area.geojson"),
			"""{"type":"FeatureCollection","features":[{"type":"Feature","properties":{"name":"a"},"geometry":{"type":"Polygon","coordinates":[[[500000,4000000],[500100,4000000],[500100,4000100],[500000,4000000]]]}}]}""");
		string gml = Path.Combine(dir, "area.gml");
		GdalInputs.Run("ogr2ogr", "-f GML \"" + gml + "\" \"" + Path.Combine(dir, "area.geojson") + "\"");

		KML.GMLToKML(gml, 32615, true);
		string kml = Path.ChangeExtension(gml, "kml");
		string text = File.ReadAllText(kml);
		Assert.Contains("<Style", text);
		Assert.Contains("<coordinates>-93,36.14", text);

		string combined = Path.Combine(dir, "all.kml");
		KML.CombineKML(new[] { kml, kml }, combined, "Places");
		Assert.Equal(2, System.Xml.Linq.XDocument.Load(combined).Descendants().Count(e => e.Name.LocalName == "Document"));
		Directory.Delete(dir, true);
	}
}
