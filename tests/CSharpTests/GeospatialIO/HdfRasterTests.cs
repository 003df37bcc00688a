/*
 * Tests writing banded rasters into an HDF dataset and reading them back. The first two tests use
 * two kinds of source raster: a memory-backed view and a BandedRaster that can resample in
 * parallel. In both, the writer replaces the raster's no-data cells with the value passed to it,
 * and the reader reports that value as NoDataValue. The third test opens providers against a
 * shared NativeResourceWrapper and checks that failed opens, even after finalizers run, leave the
 * wrapper open. Each test writes a GUID-named file in the temp folder and deletes it at its end.
 */
using System.Runtime.CompilerServices;
using Geospatial.IO;
using Geospatial.IO.Rasters;
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;
using Utility;
using Utility.DataStructures;

namespace CSharpTests.GeospatialIO;

public class HdfRasterTests
{
	[Fact]
	public void BandedRasterRoundTripsThroughHdfWithNoDataReplaced()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		// A 4 by 3 definition gives the 12 cells each band array holds.
		var rdef = new RasterDefinition(new Point(0, 40), 10, 4, 3);
		float[] b0 = Enumerable.Range(0, 12).Select(i => (float)i).ToArray();
		// Band 1 doubles band 0 except at cell 5, which holds -1, the raster's NoDataValue.
		float[] b1 = b0.Select(v => v == 5 ? -1f : 2 * v).ToArray();
		var raster = new MemoryBandedRaster<float>(rdef, new List<Memory<float>> { b0, b1 }) { NoDataValue = -1f }.ToBandedRasterView();

		// The last argument is the no-data value written to the file; the -1 cell is stored as
		// -9999.
		H5RasterWriter.WriteBandedRaster(fn, raster, "/Results/Depth", -9999f);

		var src = H5RasterWriter.TryReadBandedRaster<float>(fn, "/Results/Depth", false);
		Assert.NotNull(src);
		Assert.Equal(2, src.ProfileCount);
		Assert.Equal(-9999f, src.NoDataValue);
		Assert.Equal(rdef.Extent, src.RasterDefinition.Extent);
		float[] block = null;
		// The first argument selects band 1, matching the comparison with b1; passing null leaves
		// the call to supply the buffer.
		src.ReadBlock(1, 0, ref block);
		Assert.Equal(b1.Select(v => v == -1f ? -9999f : v), block);
		// A dataset path that is not in the file gives null rather than an exception.
		Assert.Null(H5RasterWriter.TryReadBandedRaster<float>(fn, "/Results/Missing", false));
		File.Delete(fn);
	}

	[Fact]
	public void ParallelBandedRasterIsWrittenWithNoDataReplaced()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		var rdef = new RasterDefinition(new Point(0, 40), 10, 4, 3);
		float[] b0 = Enumerable.Range(0, 12).Select(i => i == 5 ? -9999f : i).ToArray();
		var raster = new BandedRaster(rdef, new List<Any<float[]>> { b0 });
		// The assertion fixes the precondition that sets this case apart from the first one: this
		// raster can resample in parallel.
		Assert.True(raster.CanResampleInParallel);

		H5RasterWriter.WriteBandedRaster(fn, raster, "/Results/Depth", -1f);

		var src = H5RasterWriter.TryReadBandedRaster<float>(fn, "/Results/Depth", false);
		Assert.Equal(-1f, src.NoDataValue);
		float[] block = null;
		src.ReadBlock(0, 0, ref block);
		// The -9999 at cell 5 is expected back as -1, the value passed to the writer.
		Assert.Equal(b0.Select(v => v == -9999f ? -1f : v), block);
		File.Delete(fn);
	}

	[Fact]
	public void FailedOpensLeaveTheCallersFileWrapperOpen()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".hdf");
		var rdef = new RasterDefinition(new Point(0, 40), 10, 4, 3);
		var raster = new MemoryBandedRaster<float>(rdef, new List<Memory<float>> { new float[12] }).ToBandedRasterView();
		H5RasterWriter.WriteBandedRaster(fn, raster, "/Results/Depth");

		// One wrapper is shared by every open below; the test checks that none of the failed opens
		// disposes it.
		var hwrap = NativeResourceWrapper<H5Reader>.Give(new H5Reader(fn));
		FailToOpen(hwrap);
		// Forcing a collection and waiting for finalizers makes any provider left behind by the
		// failed opens finalize before the wrapper is checked.
		GC.Collect();
		GC.WaitForPendingFinalizers();

		Assert.False(hwrap.IsDisposed);
		// The same wrapper still opens the real dataset after the failures.
		using (var opened = H5MultiBandRasterProvider<float>.Open(hwrap, "/Results/Depth"))
			Assert.Equal(1, opened.ProfileCount);
		File.Delete(fn);
	}

	/// <summary>
	/// NoInlining keeps the failed opens in their own stack frame, so nothing they create stays
	/// referenced from the caller when the collection runs.
	/// </summary>
	[MethodImpl(MethodImplOptions.NoInlining)]
	private static void FailToOpen(NativeResourceWrapper<H5Reader> hwrap)
	{
		// A missing dataset fails both opens; the untiled one is no tile provider.
		Assert.ThrowsAny<Exception>(() => H5MultiBandRasterProvider<float>.Open(hwrap, "/Results/Missing"));
		Assert.False(H5MultiBandTileProvider<float>.TryOpen(hwrap, "/Results/Missing", out _).Result);
		// The dataset exists, but it was written without tiles, so TryOpen reports false instead
		// of throwing.
		Assert.False(H5MultiBandTileProvider<float>.TryOpen(hwrap, "/Results/Depth", out _).Result);
	}
}
