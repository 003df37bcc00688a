/*
 * Tests reading and writing shapefiles. Polygons, points and polylines are written with
 * ShapefileWriter and read back into typed feature collections, one polygon set also reprojected
 * through its .prj file. Other shapefiles are made with ogr2ogr from inline GeoJSON to get typed
 * DBF fields and Z values. The failure tests cover a wrong shape type, a missing SHX file and a
 * header parse of a file that is not a .shp. Each test uses its own folder; the "GDAL" collection
 * keeps the tests from running in parallel with the other tests in that collection.
 */
using Geospatial.Features;
using Geospatial.GDALAssist;
using Geospatial.IO;
using Geospatial.Vectors;
using CSharpTests.GDALAssist;

namespace CSharpTests.GeospatialIO;

[Collection("GDAL")]
public class ShapefileTests : IDisposable
{
	private readonly string _dir = GdalInputs.NewFolder();

	public ShapefileTests() => GDALSetup.InitializeMultiplatform();

	public void Dispose() => Directory.Delete(_dir, true);

	[Fact]
	public void PolygonsRoundTripWithTheirAttributesAndAreReprojectedThroughThePrj()
	{
		// Two squares in UTM zone 15; (500000, 0) is where the zone's central meridian (-93) meets the equator.
		var shp = Path.Combine(_dir, "squares.shp");
		var squares = new[]
		{
			new Polygon(new[] { new Point(500000, 0), new Point(500000, 1000), new Point(501000, 1000), new Point(501000, 0) }),
			new Polygon(new[] { new Point(502000, 0), new Point(502000, 500), new Point(502500, 500), new Point(502500, 0) }),
		};
		ShapefileWriter.WriteShapefile(shp, "squares", squares.AsMemory());
		// The .prj written beside the shapefile is what the reprojected read below converts from.
		new EPSGProjection(32615).ExportEsri(ShapefileWriter.PRJFilename(shp));

		Assert.True(ShapefileWriter.IsPolygonShapefile(shp));
		Assert.True(ShapefileWriter.TryReadShapefile(shp, out PolygonFeatureCollection read).Result);
		Assert.Equal(2, read.Count);
		// The Point type argument makes xUnit compare the two polygons as sequences of points.
		Assert.Equal<Point>(squares[1], read[1]);
		// A shapefile written without fields gets OGR's FID column: one row per feature.
		Assert.Equal(new object[] { 0, 1 }, read.AttributeTable.Rows.Select(r => r["FID"]));

		// Passing a target projection reprojects on read, from the .prj's UTM to geographic
		// degrees.
		Assert.True(ShapefileWriter.TryReadShapefile(shp, out PolygonFeatureCollection geographic, new EPSGProjection(4326)).Result);
		// The first vertex, (500000, 0), maps to longitude -93 and latitude 0, checked to 6
		// decimal places.
		Assert.Equal(-93, geographic[0][0].X, 6);
		Assert.Equal(0, geographic[0][0].Y, 6);
	}

	[Fact]
	public void PointsAndPolylinesRoundTrip()
	{
		var ptsShp = Path.Combine(_dir, "pts.shp");
		var pts = new[] { new Point(1, 2), new Point(3.5, -4.25), new Point(1e6, 2e6) };
		ShapefileWriter.WriteShapefile(ptsShp, "pts", pts.AsMemory());
		Assert.True(ShapefileWriter.TryReadShapefile(ptsShp, out PointFeatureCollection readPts).Result);
		// Only X and Y are compared; each read feature is rebuilt as a plain Point.
		Assert.Equal(pts, readPts.Select(p => new Point(p.X, p.Y)));
		// There is one attribute row per point, though no fields were written.
		Assert.Equal(3, readPts.AttributeTable.RowCount);

		var linesShp = Path.Combine(_dir, "lines.shp");
		var line = new Polyline(new[] { new Point(0, 0), new Point(10, 5), new Point(20, 0) });
		ShapefileWriter.WriteShapefile(linesShp, "lines", new[] { line }.AsMemory());
		Assert.True(ShapefileWriter.TryReadShapefile(linesShp, out PolylineFeatureCollection readLines).Result);
		Assert.Equal<Point>(line, Assert.Single(readLines));
	}

	[Fact]
	public void DbfFieldsAreReadAsTheirTypes()
	{
		var json = Path.Combine(_dir, "in.geojson");
		File.WriteAllText(json, """
			{"type":"FeatureCollection","features":[
			{"type":"Feature","properties":{"name":"a","code":7,"area":100.5},"geometry":{"type":"Point","coordinates":[0,0]}},
			{"type":"Feature","properties":{"name":"b c","code":-12,"area":-0.25},"geometry":{"type":"Point","coordinates":[1,1]}}]}
			""");
		var shp = Path.Combine(_dir, "typed.shp");
		// ogr2ogr turns the GeoJSON properties into DBF fields of matching types.
		GdalInputs.Run("ogr2ogr", "-f \"ESRI Shapefile\" \"" + shp + "\" \"" + json + "\"");

		// global:: resolves Geospatial from the root namespace, not from a name relative to the
		// test's namespace.
		Assert.True(ShapefileWriter.TryReadDbf(ShapefileWriter.DBFFilename(shp), out global::Geospatial.Table t).Result);
		// The columns keep the property order name, code, area, and are typed string, int and
		// double.
		Assert.Equal(new[] { typeof(string), typeof(int), typeof(double) }, t.Columns.Select(c => c.Type));
		Assert.Equal(new object[] { "a", 7, 100.5 }, t[0].ItemArray);
		Assert.Equal(new object[] { "b c", -12, -0.25 }, t[1].ItemArray);
	}

	[Fact]
	public void MissingPartsAndOtherShapeTypesFail()
	{
		var shp = Path.Combine(_dir, "pts.shp");
		ShapefileWriter.WriteShapefile(shp, "pts", new[] { new Point(1, 2) }.AsMemory());

		Assert.False(ShapefileWriter.IsPolygonShapefile(shp));
		var wrongType = ShapefileWriter.TryReadShapefile(shp, out PolygonFeatureCollection polys);
		Assert.False(wrongType.Result);
		Assert.Null(polys);
		// The first message gives the reason the polygon read failed: the shape type in the
		// header.
		Assert.Equal(ShapefileWriter.MessageCodes.ErrorParsingShpHeaderBadShpType, wrongType.Messages[0].MessageType);

		// Without the SHX index file, reading fails and leaves the out collection null.
		File.Delete(ShapefileWriter.SHXFilename(shp));
		Assert.False(ShapefileWriter.TryReadShapefile(shp, out PointFeatureCollection pts).Result);
		Assert.Null(pts);
		// The DBF file is not a shapefile, so its header does not parse.
		Assert.False(ShapefileWriter.TryParseShapefileHeader(ShapefileWriter.DBFFilename(shp), out _).Result);
	}

	[Fact]
	public void PolylineZValuesAreReadAfterTheirRange()
	{
		var json = Path.Combine(_dir, "z.geojson");
		File.WriteAllText(json, """
			{"type":"FeatureCollection","features":[
			{"type":"Feature","properties":{},"geometry":{"type":"LineString","coordinates":[[0,0,5],[10,0,7],[20,0,6]]}}]}
			""");
		var shp = Path.Combine(_dir, "z.shp");
		GdalInputs.Run("ogr2ogr", "-f \"ESRI Shapefile\" \"" + shp + "\" \"" + json + "\"");

		Assert.True(ShapefileWriter.TryReadShapefile(shp, out PolylineFeatureCollection read).Result);
		// Each vertex keeps the third coordinate from the GeoJSON, in vertex order.
		Assert.Equal(new double[] { 5, 7, 6 }, Assert.Single(read).Z);
	}
}
