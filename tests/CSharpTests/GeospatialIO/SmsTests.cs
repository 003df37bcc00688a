/*
 * Tests the SMS readers and the fort.63 text writer. A grid file of nodes and one-based triangles
 * is imported into a TIN, and fort.63 text is parsed into one row of values per timestep. fort.63
 * files written from an HDF water surface dataset are read back with the V2 parser. The inputs
 * include a second time slightly under 3600 and a run with a single output time.
 */
using Geospatial.IO;
using H5Assist;

namespace CSharpTests.GeospatialIO;

public class SmsTests
{
	[Fact]
	public void SmsMeshDefinitionImportsPointsAndOneBasedTriangles()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".grd");
		// After the name line, "2 4" gives two triangles and four nodes; node lines are id, x, y,
		// z and triangle lines are id, 3, then three one-based node numbers.
		File.WriteAllLines(fn, new[] { "Channel", "2 4", "1 0 0 10", "2 10 0 11", "3 10 10 12", "4 0 10 13", "1 3 1 2 3", "2 3 1 3 4" });
		Assert.True(Sms.TryImportSMSMeshDefinition(fn, out var name, out var tin));
		Assert.Equal("Channel", name);
		Assert.Equal(4, tin.Count);
		// The one-based node numbers 1 2 3 and 1 3 4 become the zero-based rows 0 1 2 and 0 2 3.
		Assert.Equal(new[,] { { 0, 1, 2 }, { 0, 2, 3 } }, tin.GetConnectivityArray());

		// The second node line lacks its z value, which makes the whole import fail.
		File.WriteAllLines(fn, new[] { "Channel", "2 4", "1 0 0 10", "2 10 0", "3 10 10 12", "4 0 10 13", "1 3 1 2 3", "2 3 1 3 4" });
		Assert.False(Sms.TryImportSMSMeshDefinition(fn, out _, out _));
		File.Delete(fn);
	}

	[Fact]
	public void Fort63TextGivesOneRowPerTimestep()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".63");
		// Each timestep opens with a time and step number line, followed by one node id and value
		// per node; two steps of three nodes become a 2 by 3 array.
		File.WriteAllLines(fn, new[] { "run", "grid", "header", "2 3 1800 1800", "1800 1", "1 1.5", "2 2.5", "3 3.5", "3600 2", "1 4", "2 5", "3 6" });
		Assert.True(Sms.TryParseFort63TextFile(fn, out double[,] values));
		Assert.Equal(new double[,] { { 1.5, 2.5, 3.5 }, { 4, 5, 6 } }, values);
		File.Delete(fn);
	}

	/// <summary>
	/// Both inputs must give the same two rows, whether the second time is exactly 3600 or a hair
	/// under it.
	/// </summary>
	[Theory]
	[InlineData(3600.0)]
	[InlineData(3599.9999997904524)] // one hour as days times 86400
	public void Fort63TextWrittenFromHdfReadsBackLineByLine(double secondTime)
	{
		string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
		Directory.CreateDirectory(dir);
		string h5 = Path.Combine(dir, Sms.WaterSurfaceFilename);
		using (var hw = new H5Writer(h5))
		{
			hw.WriteDataset("Datasets/Water Surface Elevation (63)/Times", new[] { 0.0, secondTime });
			// The -99999 is expected back unchanged, not treated as missing.
			hw.WriteDataset("Datasets/Water Surface Elevation (63)/Values", new float[,] { { 1.5f, -99999f, 3.5f }, { 4.25f, 5.5f, 6.75f } });
		}
		// WriteTheStupidTextFile writes fort.63 into the HDF file's folder, where the next line
		// reads it.
		Sms.WriteTheStupidTextFile(h5);
		Assert.True(Sms.TryParseFort63TextFile_V2(Path.Combine(dir, "fort.63"), out var values));
		Assert.Equal(new[] { new[] { 1.5f, -99999f, 3.5f }, new[] { 4.25f, 5.5f, 6.75f } }, values);
		Directory.Delete(dir, true);
	}

	[Fact]
	public void Fort63TextOfARunWithOneOutputTimeIsWritten()
	{
		string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
		Directory.CreateDirectory(dir);
		string h5 = Path.Combine(dir, Sms.WaterSurfaceFilename);
		using (var hw = new H5Writer(h5))
		{
			// A single output time must still produce a file with one row.
			hw.WriteDataset("Datasets/Water Surface Elevation (63)/Times", new[] { 0.0 });
			hw.WriteDataset("Datasets/Water Surface Elevation (63)/Values", new float[,] { { 1.5f, 2.5f } });
		}
		Sms.WriteTheStupidTextFile(h5);
		Assert.True(Sms.TryParseFort63TextFile_V2(Path.Combine(dir, "fort.63"), out var values));
		Assert.Equal(new[] { new[] { 1.5f, 2.5f } }, values);
		Directory.Delete(dir, true);
	}
}
