/*
 * Saves a classification and one parameter to an HDF land cover file and parses it back. The test
 * checks each class name by its id and that a class without a parameter value gets no entry.
 */
using Geospatial.IO;
using Geospatial.Rasters.Classifications;

namespace CSharpTests.GeospatialIO;

public class LandCoverTests
{
	[Fact]
	public void SavedLandCoverParsesBackWithMissingValuesLeftOut()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		// The ids are listed out of order, and names are then looked up by id rather than by
		// position.
		var cls = new Classification(new Dictionary<int, string> { { 2, "Water" }, { 1, "Forest" } });
		var n = new Parameter("ManningsN", new Dictionary<string, float> { { "Forest", 0.1f } });
		// hasRasterFile is saved as false and is expected back through the out flag.
		LandCoverReader.Save(fn, cls, new List<Parameter> { n }, hasRasterFile: false);

		var back = LandCoverReader.ParseLandCoverFile(fn, out ParameterSet vars, out bool hasRaster);
		File.Delete(fn);

		Assert.False(hasRaster);
		Assert.Equal("Forest", back.GetName(1));
		Assert.Equal("Water", back.GetName(2));
		var p = Assert.Single(vars);
		Assert.Equal("ManningsN", p.VariableName);
		Assert.Equal(0.1f, p.Values["Forest"]);
		// Water had no ManningsN value, so its key is left out rather than filled with a default.
		Assert.False(p.Values.ContainsKey("Water"));
	}
}
