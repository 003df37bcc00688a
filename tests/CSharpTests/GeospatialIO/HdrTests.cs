/*
 * Checks that HDR.MakeHDR writes an ASCII grid header in order. Extent(1000, 2000, 500, 1000)
 * yields xllcorner 1000 and yllcorner 500, so the corner is the extent's lower left.
 */
using Geospatial.IO;
using Geospatial.Vectors;

namespace CSharpTests.GeospatialIO;

public class HdrTests
{
	[Fact]
	public void AsciiGridHeaderStartsAtTheLowerLeftCorner()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdr");
		HDR.MakeHDR(new Extent(1000, 2000, 500, 1000), 5, 200, 100, fn, -9999f);
		Assert.Equal(new[] { "ncols 200", "nrows 100", "xllcorner 1000", "yllcorner 500", "cellsize 5", "NODATA_value -9999" },
			File.ReadAllLines(fn));
		File.Delete(fn);
	}
}
