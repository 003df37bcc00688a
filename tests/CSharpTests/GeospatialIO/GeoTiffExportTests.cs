/*
 * Tests for exporting and converting rasters to GeoTIFF. One test exports a generated float raster
 * with overviews, then checks the TIFF directory count, the cells, the extent and the projection.
 * Others convert an ASCII grid through GDAL and convert the tiled result again, reading the second
 * file both natively and through GDAL. The rest cover the no-data override, scaling and failure
 * cases. xUnit builds a new instance per test, so each test gets its own folder, deleted
 * recursively in Dispose. The "GDAL" collection keeps these tests from running in parallel with
 * the other tests in that collection.
 */
using Geospatial.GDALAssist;
using Geospatial.IO;
using Geospatial.Rasters;
using Geospatial.Vectors;
using CSharpTests.GDALAssist;
using TiffBinaryReader;

namespace CSharpTests.GeospatialIO;

[Collection("GDAL")]
public class GeoTiffExportTests : IDisposable
{
	private readonly string _dir = GdalInputs.NewFolder();

	/// <summary>
	/// GDAL is initialised before each test, because every test writes or reads through it.
	/// </summary>
	public GeoTiffExportTests() => GDALSetup.InitializeMultiplatform();

	public void Dispose() => Directory.Delete(_dir, true);

	/// <summary>A 300 x 200 raster of 2 m cells in UTM 15 whose cells hold row * 1000 + col; cell (0, 0) is no-data.</summary>
	private static MemoryRaster<float> Source()
	{
		var rd = new RasterDefinition(new Point(500000, 4000400), 2, 200, 300);
		// Index i is laid out row by row with 300 columns, so i / 300 is the row and i % 300 the
		// column; i = 301 gives 1 * 1000 + 1 = 1001.
		var cells = Enumerable.Range(0, rd.CellCount).Select(i => (float)(i / 300 * 1000 + i % 300)).ToArray();
		// Cell (0, 0) is overwritten with the value that the next line declares as NoDataValue, so
		// the round trip also carries one no-data cell.
		cells[0] = -9999;
		return new MemoryRaster<float>(rd, cells) { NoDataValue = -9999 };
	}

	[Fact]
	public void ExportWithOverviewsWritesTheCellsAFullPyramidAndTheGeoreference()
	{
		var src = Source();
		var tif = Path.Combine(_dir, "out.tif");
		// Writes the same definition the source already has, with the projection given explicitly
		// as EPSG 32615.
		TiffExportEngine.ExportWithOverviews(tif, src, src.RasterDefinition, new EPSGProjection(32615));

		// The file holds one TIFF directory for the full-resolution image plus one per level of
		// the full pyramid.
		using (var tf = new TiffFile(tif))
			Assert.Equal(1 + src.RasterDefinition.DefaultOverviews(OverviewBehavior.CreateFullPyramid).Count, tf.Directories.Count);
		var back = RasterReader.TryReadTiff(tif);
		Assert.Equal(src.RasterDefinition.Extent, back.RasterDefinition.Extent);
		// Resampling each raster onto its own definition gives its cells in order, so this
		// compares every cell, the no-data cell included.
		Assert.Equal(src.Resample(src.RasterDefinition), back.Resample(back.RasterDefinition));
		Assert.True(GDALRaster.GetProjection(tif).IsEqual(new EPSGProjection(32615)));
	}

	[Fact]
	public void ConvertFileReadsThroughGdalOrTheNativeReaderAndKeepsTheProjection()
	{
		// An ASCII grid goes through GDAL; the tiled float GeoTIFF it becomes is read natively.
		var asc = GdalInputs.WriteGrid(_dir);
		var first = Path.Combine(_dir, "first.tif");
		// Casting null to a config type picks which ConvertFile overload runs; here the
		// interpolated one, below the plain one. Result is the success flag of the returned value.
		Assert.True(TiffExportEngine.ConvertFile<float>(asc, first, (InterpolatedRasterFileConverterConfig<float>)null).Result);
		var second = Path.Combine(_dir, "second.tif");
		Assert.True(TiffExportEngine.ConvertFile<float>(first, second, (RasterFileConverterConfig)null).Result);

		// TryGetBestRasterizer also returns whether it chose the native reader and a disposable
		// that must outlive every read, hence the using around the reads.
		var raster = RasterReader.TryGetBestRasterizer<float>(second, out bool native, out var cleanup);
		using (cleanup)
		{
			Assert.True(native);
			Assert.Equal(GdalInputs.GridValues, raster.Resample(raster.RasterDefinition));
			// The converted file keeps the grid's upper-left corner.
			Assert.Equal(new Point(500000, 4000030), raster.RasterDefinition.Extent.UpperLeft);
		}
		Assert.True(GDALRaster.GetProjection(second).IsEqual(new EPSGProjection(32615)));

		// Asked for GDAL, the same file is read through it, one call at a time.
		var viaGdal = RasterReader.TryGetBestRasterizer<float>(second, out native, out cleanup, RasterFileConverterConfig.GDALDriver);
		using (cleanup)
		{
			Assert.False(native);
			Assert.Equal(GdalInputs.GridValues, viaGdal.Resample(viaGdal.RasterDefinition));
		}
	}

	[Fact]
	public void ConvertFileAppliesTheSourceNoDataOverrideTheScaleAndTheDestinationNoData()
	{
		// 11 is taken as the source's no-data, so the old -9999 cell becomes a value.
		var config = InterpolatedRasterFileConverterConfig<float>.Default();
		// Cells equal to 11 are treated as no-data in the source, so the old -9999 cell is read as
		// an ordinary value.
		config.OverrideSourceNoData = 11;
		// Every value is multiplied by 10 on conversion, so a cell holding 3 comes out as 30 and
		// -9999 as -99990.
		config.ConvertScaleFactor = 10;
		// Cells taken as no-data are written as -1, which also becomes the output's NoDataValue.
		config.DestinationNoData = -1;
		var tif = Path.Combine(_dir, "scaled.tif");
		Assert.True(TiffExportEngine.ConvertFile(GdalInputs.WriteGrid(_dir), tif, config).Result);

		var raster = RasterReader.TryGetBestRasterizer<float>(tif, out _, out var cleanup);
		using (cleanup)
		{
			Assert.Equal(-1f, raster.NoDataValue);
			Assert.Equal(new float[] { 10, 20, 30, 40, 50, 60, 70, 80, 90, 100, -1, -99990 }, raster.Resample(raster.RasterDefinition));
		}
	}

	[Fact]
	public void ConvertFileRefusesAnExistingDestinationAndReportsAnUnreadableSource()
	{
		var asc = GdalInputs.WriteGrid(_dir);
		var tif = Path.Combine(_dir, "dem.tif");
		// The destination exists before conversion, and its content is not a raster, so it can
		// serve as an unreadable source below.
		File.WriteAllText(tif, "not a raster");

		// Assert.Throws matches the exact type, so the default config must make the call throw a
		// plain Exception when the destination exists.
		Assert.Throws<Exception>(() => TiffExportEngine.ConvertFile<float>(asc, tif, RasterFileConverterConfig.Default()));
		var config = InterpolatedRasterFileConverterConfig<float>.Default();
		config.OverwriteDestinationFile = true;
		// With overwriting allowed, an unreadable source is reported through a false Result rather
		// than an exception.
		Assert.False(TiffExportEngine.ConvertFile(tif, Path.Combine(_dir, "out.tif"), config).Result);
		// A source that does not exist throws, even with OverwriteDestinationFile set.
		Assert.Throws<FileNotFoundException>(() => TiffExportEngine.ConvertFile(Path.Combine(_dir, "none.asc"), tif, config));
	}
}
