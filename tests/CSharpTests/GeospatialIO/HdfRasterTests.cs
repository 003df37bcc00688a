using Geospatial.IO;
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace CSharpTests.GeospatialIO;

public class HdfRasterTests
{
	[Fact]
	public void BandedRasterRoundTripsThroughHdfWithNoDataReplaced()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		var rdef = new RasterDefinition(new Point(0, 40), 10, 4, 3);
		float[] b0 = Enumerable.Range(0, 12).Select(i => (float)i).ToArray();
		float[] b1 = b0.Select(v => v == 5 ? -1f : 2 * v).ToArray();
		var raster = new MemoryBandedRaster<float>(rdef, new List<Memory<float>> { b0, b1 }) { NoDataValue = -1f }.ToBandedRasterView();

		H5RasterWriter.WriteBandedRaster(fn, raster, "/Results/Depth", -9999f);

		var src = H5RasterWriter.TryReadBandedRaster<float>(fn, "/Results/Depth", false);
		Assert.NotNull(src);
		Assert.Equal(2, src.ProfileCount);
		Assert.Equal(-9999f, src.NoDataValue);
		Assert.Equal(rdef.Extent, src.RasterDefinition.Extent);
		float[] block = null;
		src.ReadBlock(1, 0, ref block);
		Assert.Equal(b1.Select(v => v == -1f ? -9999f : v), block);
		Assert.Null(H5RasterWriter.TryReadBandedRaster<float>(fn, "/Results/Missing", false));
		File.Delete(fn);
	}
}
