using System.Diagnostics;
using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

/// <summary>The GDAL tests share GDAL's process-wide set-up, so they run one at a time.</summary>
[CollectionDefinition("GDAL")]
public class GdalCollection { }

/// <summary>Inputs the GDAL tests make for themselves in a temporary folder.</summary>
static class GdalInputs
{
	public static string NewFolder() => Directory.CreateTempSubdirectory("gdal").FullName;

	/// <summary>Grid values, row by row; the last cell is no-data.</summary>
	public static readonly float[] GridValues = { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, -9999 };

	/// <summary>A 4 x 3 ESRI ASCII grid of 10 m cells in UTM zone 15 (WGS84), upper left at (500000, 4000030).</summary>
	public static string WriteGrid(string dir, string name = "dem")
	{
		string asc = Path.Combine(dir, name + ".asc");
		File.WriteAllText(asc, "ncols 4\nnrows 3\nxllcorner 500000\nyllcorner 4000000\ncellsize 10\nNODATA_value -9999\n" +
			"1 2 3 4\n5 6 7 8\n9 10 11 -9999\n");
		new EPSGProjection(32615).ExportEsri(Path.ChangeExtension(asc, ".prj"));
		return asc;
	}

	/// <summary>The grid as a GeoTIFF, made by gdal_translate.</summary>
	public static string WriteGeoTiff(string dir, string name = "dem")
	{
		string tif = Path.Combine(dir, name + ".tif");
		Executables.GdalTranslate("-of GTiff -ot Float32 \"" + WriteGrid(dir, name) + "\" \"" + tif + "\"", out _, out string err);
		Assert.True(File.Exists(tif), err);
		return tif;
	}

	/// <summary>Runs a gdal-bin tool directly, to make an input the code under test reads.</summary>
	public static void Run(string tool, string args)
	{
		var p = Process.Start(new ProcessStartInfo(tool, args) { RedirectStandardError = true, RedirectStandardOutput = true })!;
		string err = p.StandardError.ReadToEnd();
		p.StandardOutput.ReadToEnd();
		p.WaitForExit();
		Assert.True(p.ExitCode == 0, err);
	}
}
