/*
 * Runs the GDAL and OGR command-line wrappers on a GeoTIFF made from a small grid and checks their
 * output text and the files they leave behind. The first test chains the tools so that each one
 * reads what the one before it wrote. The second test covers quoting of paths that contain a
 * space, the overviews from ExportToGoodTiff, and world-file parsing under a culture that uses a
 * comma as its decimal separator.
 */
using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class ExecutablesTests
{
	public ExecutablesTests() => GDALSetup.InitializeMultiplatform();

	[Fact]
	public void TheCommandLineToolsRun()
	{
		string dir = GdalInputs.NewFolder();
		string tif = GdalInputs.WriteGeoTiff(dir);
		// Wraps a file name in this folder in double quotes, so the wrappers that take one
		// argument string get paths that would stay whole even with spaces in them.
		string Q(string name) => "\"" + Path.Combine(dir, name) + "\"";

		Executables.GdalWarp("-t_srs EPSG:4326 \"" + tif + "\" " + Q("wgs.tif"), out _, out _);
		Executables.GdalBuildVRT(new[] { tif, Path.Combine(dir, "wgs.tif") }, Path.Combine(dir, "all.vrt"), out _, out _);
		// One overview at factor 2 turns the 4 x 3 grid into 2 x 2, because 3 / 2 rounds up to 2;
		// the GdalInfo line below checks for that size.
		Executables.GdalAddo(tif, new[] { 2 }, false, out _, out _);
		Executables.GdalInfo("\"" + tif + "\"", out string info, out _);
		Assert.Contains("Overviews: 2x2", info);

		string so = "", se = "";
		// Draws contours every 2 units into a shapefile, and the lines after it read that
		// shapefile. This wrapper takes its output strings by ref, not out.
		Executables.GdalContour(tif, Path.Combine(dir, "contours.shp"), 2f, ref so, ref se);
		Executables.OgrInfo("-so " + Q("contours.shp") + " contours", out string ogrInfo, out _);
		Assert.Contains("Geometry: Line String", ogrInfo);
		Executables.Ogr2ogr("-f GPKG " + Q("contours.gpkg") + " " + Q("contours.shp"), out _, out _);
		// Burns the value 1 at 10 m cells from the GeoPackage made from the contours, so this line
		// depends on every tool step before it.
		Executables.GdalRasterize("-burn 1 -ot Byte -tr 10 10 " + Q("contours.gpkg") + " " + Q("burnt.tif"), out _, out _);

		foreach (var f in new[] { "wgs.tif", "all.vrt", "contours.gpkg", "burnt.tif" })
			Assert.True(File.Exists(Path.Combine(dir, f)), f);
		Directory.Delete(dir, true);
	}

	[Fact]
	public void OverviewsBuildInAFolderWithASpaceAndWorldFilesReadUnderACommaCulture()
	{
		string root = GdalInputs.NewFolder();
		// The space in "my maps" checks that the paths the wrappers hand on stay quoted.
		string dir = Directory.CreateDirectory(Path.Combine(root, "my maps")).FullName;
		string tif = GdalInputs.WriteGeoTiff(dir);
		Executables.GdalAddo(tif, new[] { 2 }, false, out _, out _);
		Executables.GdalInfo("\"" + tif + "\"", out string info, out _);
		Assert.Contains("Overviews: 2x2", info);

		// A raster over 512 px wide gets overviews from ExportToGoodTiff.
		string wide = Path.Combine(dir, "wide.asc"), good = Path.Combine(dir, "good.tif");
		File.WriteAllText(wide, "ncols 600\nnrows 1\nxllcorner 0\nyllcorner 0\ncellsize 1\n" + string.Join(" ", Enumerable.Repeat("1", 600)) + "\n");
		GDALRaster.ExportToGoodTiff(wide, good);
		Executables.GdalInfo("\"" + good + "\"", out info, out _);
		// The 600-pixel row reduced by a factor of 2 gives a 300 x 1 overview.
		Assert.Contains("Overviews: 300x1", info);

		string wld = Path.Combine(dir, "dem.tfw");
		// The lines follow the world-file order: pixel width, two rotation terms, negative pixel
		// height, then the centre of the upper-left cell, which is 500000 plus half of 2.5.
		File.WriteAllLines(wld, new[] { "2.5", "0", "0", "-2.5", "500001.25", "4000098.75" });
		var culture = System.Globalization.CultureInfo.CurrentCulture;
		// The German culture writes decimals with a comma, so a parser that used the current
		// culture would misread "2.5".
		System.Globalization.CultureInfo.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
		try
		{
			Assert.Equal(new[] { 2.5, 0, 0, -2.5, 500001.25, 4000098.75 }, Executables.ReadWLD(wld));
		}
		finally
		{
			// Restoring the culture in finally keeps the German setting from leaking into later
			// tests on this thread when the assertion fails.
			System.Globalization.CultureInfo.CurrentCulture = culture;
		}
		Directory.Delete(root, true);
	}
}
