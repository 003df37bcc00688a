/*
 * Tests of the TiffAssist writers and readers. Files are written with the typed tile writers into
 * a per-instance temporary folder that Dispose deletes. They are then read back by tile, through
 * metadata and statistics, by histogram, through gdalinfo and under a comma-decimal culture.
 * WriteTerrain supplies a shared raster whose values are known per column, so the tests can
 * predict the minimum, maximum, mean and histogram counts.
 */
using System.Diagnostics;
using System.Globalization;
using System.Text.Json;
using Geospatial.Rasters;
using TiffAssist;

namespace CSharpTests.TiffAssist;

public class TiffAssistTests : IDisposable
{
	/// <summary>
	/// xUnit builds a new instance for each test, so each test gets its own folder.
	/// </summary>
	private readonly string _dir = Directory.CreateTempSubdirectory("tiffassist").FullName;

	public void Dispose() => Directory.Delete(_dir, true);

	/// <summary>A 300 x 200 float GeoTIFF at (1000, 5000), cell size 2, in two 256 tiles: cell (row, col)
	/// holds col + 0.04, rounded to one decimal; cell (0, 0) is no-data.</summary>
	private string WriteTerrain()
	{
		var file = Path.Combine(_dir, "terrain.tif");
		var md = new TiffMetadata<float>(-9999f, RoundTo.OneDecimal) { DataType = "Elevation", DataUnits = "Feet" };
		using var w = new FloatTiffWriter(file, 300, 200, true, md);
		w.SetGeoLocation(1000, 5000, 2);
		for (var t = 0; t < 2; t++)
		{
			var tile = new float[256 * 256];
			// Each value is its image column plus 0.04, since tile 1 starts at column 256.
			// One-decimal rounding then turns tile 1's index 5, 261.04, into the 261 checked
			// below.
			for (var i = 0; i < tile.Length; i++) tile[i] = t * 256 + i % 256 + 0.04f;
			if (t == 0) tile[0] = -9999f;
			w.WriteTile(t, tile);
		}
		return file;
	}

	[Fact]
	public void FloatTiffReadsBackTilesNoDataStatsAndGeolocation()
	{
		var file = WriteTerrain();
		using var r = new FloatTiffReader(file);
		Assert.Equal(-9999f, r.GetNoData());
		float[] tile = null;
		r.GetTile(0, 1, ref tile);
		Assert.Equal(261f, tile[5]);
		r.GetTile(0, 0, ref tile);
		Assert.Equal(-9999f, tile[0]);
		Assert.True(r.TryGetGeoLocation(0, out var minX, out var maxY, out var cellSize));
		Assert.Equal((1000.0, 5000.0, 2.0), (minX, maxY, cellSize));
		var md = r.GetTiffMetadata(0);
		Assert.Equal((RoundTo.OneDecimal, "Elevation", "Feet"), (md.Rounding, md.DataType, md.DataUnits));
		// Columns 0..299 give a minimum of 0, a maximum of 299 and a mean of 149.5. One no-data
		// cell out of 300 x 200 = 60000 gives the fraction 1/60000.
		r.ReadGDALStats(0, out var min, out var max, out var mean, out _, out var fracNoData);
		Assert.Equal((0.0, 299.0), (min, max));
		Assert.Equal(149.5, mean, 0.01);
		Assert.Equal(1.0 / 60000, fracNoData, 1e-7);
	}

	[Fact]
	public void HistogramAndOverviewMakeARasTiff()
	{
		var file = WriteTerrain();
		Assert.False(FloatTiffReader.IsRASTiff(file));
		var ovMd = new TiffMetadata<float>(-9999f, RoundTo.NoRounding) { IsLowResOverlay = true };
		// A half-size low-resolution overlay is written into the same file as a second directory,
		// which GetNumDirectories reports below.
		using (var ov = new FloatTiffWriter(file, 150, 100, true, ovMd, "", false))
			ov.WriteTile(0, new float[256 * 256]);

		FloatTiffWriter.ComputeSetHistogram(file, 10, out var buckets, null);

		// Cells 0..29 of each row fall in the first of ten bins over 0..299, less the no-data cell.
		Assert.Equal(5999, buckets[0]);
		// The total is 300 x 200 = 60000 cells less the one no-data cell, so the overlay's cells
		// are not counted.
		Assert.Equal(59999, buckets.Sum());
		Assert.Equal(buckets, TiffReader<float>.GetHistogram(file));
		Assert.True(FloatTiffReader.IsRASTiff(file));
		using var r = new FloatTiffReader(file);
		Assert.Equal(2, r.GetNumDirectories());
		r.ReadGDALStats(0, out var min, out var max, out _, out _, out _);
		Assert.Equal((0.0, 299.0), (min, max));
	}

	[Fact]
	public void CopyDataStretchesValuesIntoABigTiff()
	{
		var dest = Path.Combine(_dir, "stretched.tif");
		// Values are multiplied by 2 and no-data becomes -1. Cell 0 turns from -9999 into -1, cell
		// 1 from 1 into 2, and the maximum from 299 into 598.
		FloatTiffWriter.CopyData(WriteTerrain(), dest, new TiffMetadata<float>(-1f, RoundTo.NoRounding), 2f, null, "8");

		Assert.True(TiffBase.IsBigTiff(dest));
		using var r = new FloatTiffReader(dest);
		float[] tile = null;
		r.GetTile(0, 0, ref tile);
		Assert.Equal((-1f, 2f), (tile[0], tile[1]));
		r.ReadGDALStats(0, out _, out var max, out _, out _, out _);
		Assert.Equal(598.0, max);
	}

	[Fact]
	public void ByteAndIntTilesComeBackAsIntWithEdgeFill()
	{
		var bytes = Path.Combine(_dir, "classes.tif");
		var ints = Path.Combine(_dir, "ids.tif");
		// Tile 1 holds 8 in the byte file and 100001 in the int file, the values expected below.
		using (var w = new ByteTiffWriter(bytes, 300, 10, new TiffMetadata<byte>(255, RoundTo.None)))
			for (var t = 0; t < 2; t++) w.WriteTile(t, Enumerable.Repeat((byte)(t + 7), 256 * 256).ToArray());
		using (var w = new IntTiffWriter(ints, 300, 10, new TiffMetadata<int>(-1, RoundTo.None)))
			for (var t = 0; t < 2; t++) w.WriteTile(t, Enumerable.Repeat(100000 + t, 256 * 256).ToArray());

		int[] tile = null;
		foreach (var (file, value, noData) in new[] { (bytes, 8, 255), (ints, 100001, -1) })
		{
			using var r = new ConvertToIntegerTiffReader(file);
			Assert.Equal(noData, r.GetNoData());
			// Index 9 * 256 + 43 is row 9, image column 299, the last cell inside the image. Index
			// 44 is column 300 and index 10 * 256 is row 10; both lie outside and are filled with
			// 3.
			r.GetTileFillOOB(0, 1, 3, ref tile);
			// Tile 1 holds image columns 256..299 in rows 0..9; the rest lies outside the image.
			Assert.Equal((value, value, 3, 3), (tile[0], tile[9 * 256 + 43], tile[44], tile[10 * 256]));
		}
	}

	[Fact]
	public void DoubleAndLongTilesRoundTrip()
	{
		var doubles = Path.Combine(_dir, "depth.tif");
		var longs = Path.Combine(_dir, "counts.tif");
		using (var w = new DoubleTiffWriter(doubles, 100, 100, new TiffMetadata<double>(-9999, RoundTo.Nearest16)))
			w.WriteTile(0, Enumerable.Repeat(1.03, 256 * 256).Prepend(-9999).Take(256 * 256).ToArray());
		using (var w = new LongTiffWriter(longs, 100, 100, new TiffMetadata<long>(-1, RoundTo.None)))
			w.WriteTile(0, Enumerable.Repeat(1L << 40, 256 * 256).ToArray());

		using (var r = new DoubleTiffReader(doubles))
		{
			double[] tile = null;
			r.GetTile(0, 0, ref tile);
			// Under Nearest16 rounding, 1.03 comes back as 1.0.
			Assert.Equal((-9999.0, 1.0), (tile[0], tile[1]));
			Assert.Equal(-9999.0, r.GetNoData());
		}
		using (var r = new LongTiffReader(longs))
		{
			long[] tile = null;
			r.GetTile(0, 0, ref tile);
			// 1L << 40 lies beyond the int range, and index 99 * 256 + 99 is the last cell of the
			// 100 x 100 image.
			Assert.Equal(1L << 40, tile[99 * 256 + 99]);
		}
	}

	[Fact]
	public void CreateFromFltTilesTheGridAndMapsItsNoData()
	{
		var flt = Path.Combine(_dir, "grid.flt");
		// Cell 7 holds -1, which the tiff reports as -9999; every other cell holds half its index,
		// so cell 1 is 0.5.
		var values = Enumerable.Range(0, 10 * 5).Select(i => i == 7 ? -1f : i * 0.5f).ToArray();
		// The values are written as raw 4-byte floats, row after row, and GetHDR supplies the
		// separate .hdr file beside them.
		File.WriteAllBytes(flt, values.SelectMany(BitConverter.GetBytes).ToArray());
		File.WriteAllText(Path.ChangeExtension(flt, "hdr"), TiffWriterBase.GetHDR(10, 5, 0, 0, 1, -1));
		var tif = Path.Combine(_dir, "grid.tif");

		FloatTiffWriter.CreateFromFLT(flt, tif, new TiffMetadata<float>(-9999f, RoundTo.NoRounding));

		using var r = new FloatTiffReader(tif);
		Assert.Equal((10, 5), (r.GetImageWidth(0), r.GetImageHeight(0)));
		float[] tile = null;
		r.GetTile(0, 0, ref tile);
		// Row 4, column 9 is value 49; column 10 is past the image edge.
		Assert.Equal((24.5f, -9999f, 0.5f, -9999f), (tile[4 * 256 + 9], tile[7], tile[1], tile[10]));
	}

	[Fact]
	public void GdalReadsTheWrittenFile()
	{
		var file = WriteTerrain();
		var psi = new ProcessStartInfo("gdalinfo", ["-json", file]) { RedirectStandardOutput = true };
		using var p = Process.Start(psi);
		var info = JsonDocument.Parse(p.StandardOutput.ReadToEnd()).RootElement;
		// Output is read to the end before waiting, so a full pipe buffer cannot block the
		// process.
		p.WaitForExit();

		Assert.Equal([300, 200], info.GetProperty("size").EnumerateArray().Select(e => e.GetInt32()));
		// The geotransform reads as origin x 1000, cell width 2, origin y 5000 and cell height -2.
		Assert.Equal(new[] { 1000.0, 2, 0, 5000, 0, -2 }, info.GetProperty("geoTransform").EnumerateArray().Select(e => e.GetDouble()));
		var band = info.GetProperty("bands")[0];
		Assert.Equal(-9999.0, band.GetProperty("noDataValue").GetDouble());
		Assert.Equal("299", band.GetProperty("metadata").GetProperty("").GetProperty("STATISTICS_MAXIMUM").GetString());
	}

	[Fact]
	public void GdalStatsReadBackUnderACommaDecimalCulture()
	{
		var culture = CultureInfo.CurrentCulture;
		// de-DE writes decimals with a comma, yet the mean must still come back as 149.5. The
		// culture is restored in finally so that later code on the thread does not inherit it.
		CultureInfo.CurrentCulture = new CultureInfo("de-DE");
		try
		{
			TiffReader<float>.ReadGDALStats(WriteTerrain(), 0, out _, out _, out var mean, out _, out _);
			Assert.Equal(149.5, mean, 0.01);
		}
		finally { CultureInfo.CurrentCulture = culture; }
	}
}
