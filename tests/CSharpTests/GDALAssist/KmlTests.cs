/*
 * Converts GeoJSON features through ogr2ogr into GML, then checks the KML that GMLToKML writes
 * next to each GML file and the files CombineKML merges. The flag passed to GMLToKML decides
 * between one Style that the placemarks reference and a StyleMap.
 */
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
		// The coordinates are UTM zone 15 metres, and the test passes EPSG 32615 to GMLToKML.
		GdalInputs.Run("ogr2ogr", "-f GML \"" + gml + "\" \"" + Path.Combine(dir, "area.geojson") + "\"");

		KML.GMLToKML(gml, 32615, true);
		string kml = Path.ChangeExtension(gml, "kml");
		string text = File.ReadAllText(kml);
		Assert.Contains("<Style", text);
		// An easting of 500000 lies on zone 15's central meridian, so the KML longitude is -93.
		Assert.Contains("<coordinates>-93,36.14", text);

		string combined = Path.Combine(dir, "all.kml");
		KML.CombineKML(new[] { kml, kml }, combined, "Places");
		// The same file is passed twice, so the merged file holds two Document elements.
		Assert.Equal(2, System.Xml.Linq.XDocument.Load(combined).Descendants().Count(e => e.Name.LocalName == "Document"));
		Directory.Delete(dir, true);
	}

	[Fact]
	public void StylesAndTheMergedFolderAreInTheKmlNamespace()
	{
		string dir = GdalInputs.NewFolder();
		System.Xml.Linq.XNamespace kmlNs = "http://www.opengis.net/kml/2.2";
		string Gml(string name, string geometry)
		{
			File.WriteAllText(Path.Combine(dir, name + ".geojson"),
				"""{"type":"FeatureCollection","features":[{"type":"Feature","properties":{"name":"a"},"geometry":""" + geometry + "}]}");
			string gml = Path.Combine(dir, name + ".gml");
			GdalInputs.Run("ogr2ogr", "-f GML \"" + gml + "\" \"" + Path.Combine(dir, name + ".geojson") + "\"");
			return gml;
		}
		string area = Gml("area", """{"type":"Polygon","coordinates":[[[500000,4000000],[500100,4000000],[500100,4000100],[500000,4000000]]]}""");
		string line = Gml("line", """{"type":"LineString","coordinates":[[500000,4000000],[500100,4000100]]}""");

		KML.GMLToKML(area, 32615, true);
		KML.GMLToKML(line, 32615, false);
		var styled = System.Xml.Linq.XDocument.Load(Path.ChangeExtension(area, "kml"));
		// With the flag set to true, one Style with the id MapStyle is written and the placemark
		// refers to it.
		Assert.Contains(styled.Descendants(kmlNs + "Style"), s => (string)s.Attribute("id") == "MapStyle");
		Assert.Equal("#MapStyle", (string)styled.Descendants(kmlNs + "Placemark").Single().Element(kmlNs + "styleUrl"));
		var mapped = System.Xml.Linq.XDocument.Load(Path.ChangeExtension(line, "kml"));
		// With the flag set to false, a StyleMap is written and the placemark keeps a single
		// styleUrl.
		Assert.Single(mapped.Descendants(kmlNs + "StyleMap"));
		Assert.Single(mapped.Descendants(kmlNs + "Placemark").Single().Elements(kmlNs + "styleUrl"));

		string combined = Path.Combine(dir, "all.kml");
		KML.CombineKML(new[] { Path.ChangeExtension(area, "kml") }, combined, "Places");
		Assert.Equal("Places", (string)System.Xml.Linq.XDocument.Load(combined).Root.Element(kmlNs + "Folder").Element(kmlNs + "name"));
		Directory.Delete(dir, true);
	}
}
