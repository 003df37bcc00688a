/*
 * Tests GDALRaster and the types built on it against the 4 x 3 Float32 GeoTIFF that the
 * constructor writes into a fresh folder for each test. Dispose deletes that folder. The tests
 * cover band reads, warping, statistics and histograms, VRTs, header metadata, extents, point
 * sampling, in-memory rasters that must keep their arrays through garbage collections, and files
 * that cannot be opened.
 */
using Geospatial.GDALAssist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using OSGeo.GDAL;
using System.Runtime.CompilerServices;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class GdalRasterTests : IDisposable
{
	readonly string _dir;
	readonly string _tif;

	public GdalRasterTests()
	{
		// GDAL has to be set up before WriteGeoTiff runs gdal_translate through the Executables
		// wrapper.
		GDALSetup.InitializeMultiplatform();
		_dir = GdalInputs.NewFolder();
		_tif = GdalInputs.WriteGeoTiff(_dir);
	}

	public void Dispose() => Directory.Delete(_dir, true);

	[Fact]
	public void OpensAndReadsABand()
	{
		using var r = new GDALRaster(_tif);
		Assert.Equal((4, 3, 1), (r.PixelsWide, r.PixelsTall, r.GetBandCount()));
		Assert.Equal("GTiff", r.DriverShortName);
		Assert.Equal(typeof(float), r.GetDataType());
		Assert.Equal(10, r.GetCellSizeX(), 9);
		Assert.Equal(-9999, r.GetNoData()[0]);
		Assert.True(r.GetProjection().IsEqual(new EPSGProjection(32615)));
		float[] band = null;
		r.ReadBand(1, ref band);
		// The band comes back row by row and keeps the no-data cell as -9999.
		Assert.Equal(GdalInputs.GridValues, band);
	}

	[Fact]
	public void ReadsAWarpedRaster()
	{
		using var r = new GDALRaster(_tif);
		// The same grid in US survey feet: a pure scaling, so every cell keeps its value.
		var feet = new Proj4Projection("+proj=utm +zone=15 +datum=WGS84 +units=us-ft +no_defs");
		// The target grid is the source extent reprojected into feet, so each cell lines up with a
		// source cell.
		var grid = new RasterDefinition(Projector.GetBoundingBox(r.GetFullNativeExtents(), r.GetProjection(), feet), 3, 4);
		var warped = r.ReadWarpedRaster<float>(feet, grid);
		// Only the first 11 cells are compared, because the last one is the no-data cell.
		Assert.Equal(GdalInputs.GridValues.Take(11), warped.Bands[0].Take(11));
	}

	[Fact]
	public void StatisticsAndHistograms()
	{
		GDALRaster.GetStats(_tif, out double min, out double max, out double mean, out _, true);
		// The -9999 cell is left out, so the values are 1 to 11 and their mean is 66 / 11 = 6.
		Assert.Equal((1.0, 11.0, 6.0), (min, max, mean));
		// Eleven buckets from 0.5 to 11.5 are each 1 wide and centred on one of the values 1 to
		// 11, so every count is 1.
		GDALRaster.GetHistogram(_tif, 0.5, 11.5, 11, out int[] counts, null);
		Assert.All(counts, c => Assert.Equal(1, c));
		// A default histogram is kept in a VRT's own XML.
		string vrt = Path.Combine(_dir, "dem.vrt");
		Executables.GdalBuildVRT("\"" + vrt + "\" \"" + _tif + "\"", out _, out _);
		// The test stores a histogram in the VRT and reads it back. The test's own comment says
		// GDAL keeps this default histogram in the VRT's XML.
		GDALRaster.SetHistogram(vrt, 0, 12, new[] { 4, 4, 3 });
		GDALRaster.ReadCurrentHistogram(vrt, out min, out max, out counts, null);
		Assert.Equal((0.0, 12.0), (min, max));
		Assert.Equal(new[] { 4, 4, 3 }, counts);
	}

	[Fact]
	public void CreatesNewAndInMemoryRasters()
	{
		using (var made = GDALRaster.CreateNew(Path.Combine(_dir, "new.tif"), "GTiff", 5, 2, 3, DataType.GDT_Int16))
			Assert.Equal((5, 2, 3, typeof(short)), (made.PixelsWide, made.PixelsTall, made.GetBandCount(), made.GetDataType()));

		var values = new float[,] { { 1, 2, 3 }, { 4, 5, 6 } };
		using var mem = new GDALRaster(values, 100, 200, 5, WellKnownProjections.WGS84);
		float[,] back = null;
		mem.ReadBand(1, ref back);
		Assert.Equal(values, back);
		// A MinY of 190 is 200 less two rows of 5.
		Assert.Equal(190, mem.GetFullNativeExtents().MinY, 9);
	}

	[Fact]
	public void InMemoryRasterKeepsItsArrayThroughCollections()
	{
		using var mem = RasterOverDroppedArray();
		Churn();
		float[] back = null;
		mem.ReadBand(1, ref back);
		Assert.Equal(Enumerable.Range(1, 64).Select(i => (float)i), back);
	}

	// The raster is the only holder of its array once this returns.
	[MethodImpl(MethodImplOptions.NoInlining)]
	static GDALRaster RasterOverDroppedArray() => new GDALRaster(Enumerable.Range(1, 64).Select(i => (float)i).ToArray(), 8, 8, 0, 8, 1);

	[Fact]
	public void InMemoryRasterKeepsIts2DArrayThroughCollections()
	{
		using var mem = RasterOverDropped2DArray();
		Churn();
		float[] back = null;
		mem.ReadBand(1, ref back);
		Assert.Equal(Enumerable.Range(1, 64).Select(i => (float)i), back);
	}

	[MethodImpl(MethodImplOptions.NoInlining)]
	static GDALRaster RasterOverDropped2DArray()
	{
		var values = new float[8, 8];
		for (int i = 0; i < 64; i++)
			values[i / 8, i % 8] = i + 1;
		// Once this returns, the 2D array is held only through the raster.
		return new GDALRaster(values, 0, 8, 1);
	}

	// Collects and fills the heap again, so an array that is not held is moved or its memory taken.
	static void Churn()
	{
		for (int i = 0; i < 3; i++)
		{
			GC.Collect();
			// Each round allocates 1000 arrays of 64 floats filled with -1. Memory freed from an
			// array the raster no longer held would then show -1 in place of 1 to 64.
			var junk = new float[1000][];
			for (int j = 0; j < junk.Length; j++)
				Array.Fill(junk[j] = new float[64], -1f);
		}
		GC.Collect();
	}

	[Fact]
	public void BuildsAMultibandVrt()
	{
		string second = GdalInputs.WriteGeoTiff(_dir, "second");
		string vrt = Path.Combine(_dir, "both.vrt");
		GDALRaster.BuildMultibandVRT(new List<string> { _tif, second }, vrt);
		using (var r = new GDALRaster(vrt))
		{
			Assert.Equal(2, r.GetBandCount());
			// Each input adds one band, so band 2 comes from band 1 of the second file. The path
			// is normalised before it is compared.
			r.TryIdentifyVRTFileForBand(2, out string file, out int band);
			Assert.Equal((second, 1), (Path.GetFullPath(file), band));
		}
		Assert.Contains(GDALRaster.GetVRTSources(vrt), f => f.EndsWith("second.tif"));
	}

	[Fact]
	public void SummarisesACollectionOfTimedBands()
	{
		string second = GdalInputs.WriteGeoTiff(_dir, "second");
		string vrt = Path.Combine(_dir, "timed.vrt");
		var t0 = new DateTime(2020, 1, 1, 6, 0, 0);
		var bands = new List<Tuple<BandIdentifier, DateTime>>
		{
			Tuple.Create(new BandIdentifier(new DatasetIdentifier(_tif), 1), t0),
			Tuple.Create(new BandIdentifier(new DatasetIdentifier(second), 1), t0.AddHours(1)),
		};
		// The units list has one entry per band, and the summary reports it as one unit.
		GDALRaster.BuildMultibandVRT(bands, vrt, new Dictionary<string, List<string>> { ["units"] = new() { "ft", "ft" } });
		using var rasters = GdalRasterCollection.Open(new[] { vrt });
		var summary = GdalRasterSummary.ParseCollection(rasters).Single();
		Assert.Equal(2, summary.BandCount);
		Assert.Equal(new[] { t0, t0.AddHours(1) }, summary.BandTimestamps);
		Assert.Equal("ft", summary.Units);
	}

	[Fact]
	public void MetadataReadsAndRewritesTheHeader()
	{
		Assert.Equal("GTiff", Metadata.GetDriverName(_tif));
		Metadata.SetLocationInfo(_tif, 1000, 2000, 5);
		// The values follow the GDAL geotransform order: x origin, pixel width, row rotation, y
		// origin, column rotation, and pixel height, which is negative because rows run south.
		Assert.Equal(new double[] { 1000, 5, 0, 2000, 0, -5 }, Metadata.GetLocationInfo(_tif));
		var nad83 = new EPSGProjection(26915);
		Metadata.SetProjectionInfo(_tif, nad83);
		Assert.True(Metadata.GetProjectionInfo(_tif).IsEqual(nad83));
		Assert.Equal("metre", Metadata.GetLinearUnitsName(_tif));
	}

	[Fact]
	public void BandedDataSourceReadsBlocks()
	{
		var source = new GdalBandedRasterDataSource<float>(_tif);
		Assert.Equal((1, -9999f), (source.ProfileCount, source.NoDataValue));
		float[] block = null;
		source.ReadBlock(0, 0, ref block);
		source.Dispose();
		// The block may be bigger than the grid, so only its first 12 cells are compared.
		Assert.Equal(GdalInputs.GridValues, block.Take(GdalInputs.GridValues.Length));
	}

	[Fact]
	public void UnreadableFilesAreRefused()
	{
		string notes = Path.Combine(_dir, "notes.txt");
		File.WriteAllText(notes, "not a raster");
		Assert.Null(GDALRaster.TryOpen(notes));
		// GDAL errors still throw after a refused open.
		Assert.ThrowsAny<Exception>(() => Gdal.OpenShared(notes, Access.GA_ReadOnly));
		Assert.False(GDALRaster.IsValidRaster(notes));
		Assert.ThrowsAny<Exception>(() => Gdal.OpenShared(notes, Access.GA_ReadOnly));
		Assert.True(GDALRaster.IsValidRaster(_tif));
		// GetStats on a file that is not a raster gives NaN, while the constructor below throws.
		GDALRaster.GetStats(notes, out double min, out _, out _, out _);
		Assert.True(double.IsNaN(min));
		Assert.Throws<Exception>(() => new GDALRaster(notes));
	}

	[Fact]
	public void BandWithoutColorTableHasNoColorMap()
	{
		using var r = new GDALRaster(_tif);
		Assert.Null(r.GetColorMap(1));
	}

	[Fact]
	public void NativeExtentsOfAPixelRange()
	{
		using var r = new GDALRaster(_tif);
		var full = r.GetFullNativeExtents();
		var got = r.GetNativeExtents(r.GetPixelCorners());
		Assert.Equal((full.MinX, full.MaxX, full.MinY, full.MaxY), (got.MinX, got.MaxX, got.MinY, got.MaxY));
		// Cells 5 wide and 10 tall: row 1, columns 2-5.
		string narrow = Path.Combine(_dir, "narrow.tif");
		GdalInputs.Run("gdal_translate", "-outsize 8 3 \"" + _tif + "\" \"" + narrow + "\"");
		using var n = new GDALRaster(narrow);
		got = n.GetNativeExtents(new PixelRange(1, 1, 2, 5));
		// The range starts at column 2, so x runs from 500000 + 2 × 5 to 500000 + 6 × 5. Row 1
		// lies one 10-unit row below the top at 4000030.
		Assert.Equal((500010.0, 500030.0, 4000010.0, 4000020.0), (got.MinX, got.MaxX, got.MinY, got.MaxY));
	}

	[Fact]
	public void BandedRasterSamplesPointsWithNoDataOutside()
	{
		var banded = new GdalBandedRaster<float>(_tif);
		// (500005, 4000025) is the centre of the upper-left cell, which holds 1. (500025, 4000005)
		// is in row 2, column 2, which holds 11. (400000, 0) lies outside the grid and gives
		// no-data.
		var values = banded.SamplePoints(new List<Point> { new Point(500005, 4000025), new Point(400000, 0), new Point(500025, 4000005) }, 0);
		Assert.Equal(new float[] { 1, -9999, 11 }, values);
	}

	[Fact]
	public void PooledBandedRasterReadsProfilesAndSamplesPoints()
	{
		// The pool opens a new GDALRaster from its factory whenever it needs one.
		var banded = new GdalBandedRaster<float>(new global::Utility.Memory.Pool<GDALRaster>(() => new GDALRaster(_tif)));
		float[] profile = null;
		banded.GetProfile(0, ref profile);
		Assert.Equal(GdalInputs.GridValues, profile);
		var points = new List<Point> { new Point(500005, 4000025), new Point(500025, 4000005) };
		Assert.Equal(new float[] { 1, 11 }, banded.SamplePoints(points, 0));
		// Without a band argument the result is two-dimensional, and [0, 1] is band 0 at the
		// second point.
		Assert.Equal(11f, banded.SamplePoints(points)[0, 1]);
	}

	[Fact]
	public void RasterWithoutProjectionIsLacking()
	{
		string asc = GdalInputs.WriteGrid(_dir, "bare"), bare = Path.ChangeExtension(asc, ".tif");
		// With the .prj gone, gdal_translate writes a GeoTIFF without a coordinate system.
		File.Delete(Path.ChangeExtension(asc, ".prj"));
		GdalInputs.Run("gdal_translate", "-of GTiff \"" + asc + "\" \"" + bare + "\"");
		using var r = new GDALRaster(bare);
		Assert.Equal(SRSValidation.Lacking, r.GetProjection().IsValid());
	}
}
