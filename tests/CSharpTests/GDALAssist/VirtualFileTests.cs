using System.Text;
using Geospatial.GDALAssist;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class VirtualFileTests
{
	public VirtualFileTests() => GDALSetup.InitializeMultiplatform();

	[Fact]
	public void GdalReadsBytesWrittenToAVirtualFile()
	{
		using var vf = VirtualFile.CreateInMemory();
		vf.WriteBytes(Encoding.ASCII.GetBytes("ncols 2\nnrows 1\nxllcorner 0\nyllcorner 0\ncellsize 1\n3 4\n"));
		using var r = new GDALRaster(vf.VirtualFilename, "AAIGrid");
		float[] values = null;
		r.ReadBand(1, ref values);
		Assert.Equal(new float[] { 3, 4 }, values);
	}
}
