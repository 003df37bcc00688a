/*
 * Checks that InitializeMultiplatform finds the GDAL drivers, the GDAL data folder and the PROJ
 * database through environment variables.
 */
using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class GdalSetupTests
{
	[Fact]
	public void InitializeMultiplatformFindsTheSystemsGdalAndProj()
	{
		GDALSetup.InitializeMultiplatform();
		Assert.True(GDALSetup.IsInitialized);
		Assert.Contains(Drivers.AllDrivers(), d => d.ShortName == Drivers.TIFF);
		Assert.True(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("GDAL_DATA")!, "gdalvrt.xsd")));
		Assert.True(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("PROJ_LIB")!, "proj.db")));
	}
}
