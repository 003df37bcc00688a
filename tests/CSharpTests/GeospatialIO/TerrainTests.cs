using Geospatial.Rasters;
using Geospatial.Terrain;
using H5Assist;
using TiffAssist;

namespace CSharpTests.GeospatialIO;

public class TerrainTests : IDisposable
{
	private readonly string _dir = Directory.CreateTempSubdirectory("terrain").FullName;

	public void Dispose() => Directory.Delete(_dir, true);

	[Fact]
	public void GenerateTerrainWritesStatsMasksAndStitchesForEachTiff()
	{
		// 300 x 200 cells of size 2 at (1000, 5000) in two 256 tiles; the first ten columns hold no data.
		var tif = Path.Combine(_dir, "dem.tif");
		using (var w = new FloatTiffWriter(tif, 300, 200, true, new TiffMetadata<float>(-9999f, RoundTo.NoRounding)))
		{
			w.SetGeoLocation(1000, 5000, 2);
			for (var t = 0; t < 2; t++)
			{
				var tile = new float[256 * 256];
				for (var i = 0; i < tile.Length; i++)
				{
					int col = t * 256 + i % 256;
					tile[i] = col < 10 ? -9999f : 100 + 0.1f * col;
				}
				w.WriteTile(t, tile);
			}
		}

		var hdf = Path.Combine(_dir, "Terrain.hdf");
		Terrain.GenerateTerrain(hdf, new List<string> { tif }, null, true);

		using var hr = new H5Reader(hdf);
		string file = "";
		hr.ReadAttributeScalar("/Terrain/dem", "File", ref file);
		Assert.Equal("dem.tif", file);
		float[,] stats = null;
		hr.ReadDataset(Terrain.GetMinMaxName(tif, 0), ref stats);
		Assert.Equal((101f, 125.5f, 0f), (stats[0, 0], stats[0, 1], stats[0, 2]));
		// A render block is drawn where its four corner cells hold data: 199 rows by columns 10 to 298.
		byte[,] mask = null;
		hr.ReadDataset(Terrain.GetMaskName(tif, 0), ref mask);
		Assert.Equal(199 * 289, mask.Cast<byte>().Count(b => b != 0));
		double[,] stitches = null;
		hr.ReadDataset(Terrain.GetStitchesName(), ref stitches);
		Assert.Equal(new[] { 1021, 4999, 101, 1023, 4999, 101.1, 2 }, Enumerable.Range(0, 7).Select(k => Math.Round(stitches[0, k], 3)));
	}

	// A tiff of 16 by 16 tiles whose every tile cell, padding included, holds value(row, col).
	private string WriteTif(string name, int cols, int rows, Func<int, int, float> value)
	{
		var tif = Path.Combine(_dir, name);
		using var w = new FloatTiffWriter(tif, cols, rows, true, new TiffMetadata<float>(-9999f, RoundTo.NoRounding) { TileWidth = 16, TileHeight = 16 });
		w.SetGeoLocation(1000, 5000, 2);
		int tilesWide = (cols + 15) / 16, tilesTall = (rows + 15) / 16;
		for (var t = 0; t < tilesWide * tilesTall; t++)
		{
			var tile = new float[16 * 16];
			for (var i = 0; i < tile.Length; i++)
				tile[i] = value(t / tilesWide * 16 + i / 16, t % tilesWide * 16 + i % 16);
			w.WriteTile(t, tile);
		}
		return tif;
	}

	private byte[,] GenerateMask(string tif)
	{
		var hdf = Path.Combine(_dir, Path.GetFileNameWithoutExtension(tif) + ".hdf");
		Terrain.GenerateTerrain(hdf, new List<string> { tif }, null, false);
		using var hr = new H5Reader(hdf);
		byte[,] mask = null;
		hr.ReadDataset(Terrain.GetMaskName(tif, 0), ref mask);
		return mask;
	}

	[Fact]
	public void OnePaddingColumnAndRowStayOutOfTheMask()
	{
		// 15 x 15 cells in one 16 x 16 tile: render blocks need both neighbours inside, so 14 x 14 are drawn.
		var mask = GenerateMask(WriteTif("pad.tif", 15, 15, (r, c) => 100));
		Assert.Equal(14 * 14, mask.Cast<byte>().Count(b => b != 0));
	}

	[Fact]
	public void AllDataTileBesideAnEmptyTileMarksItsEdge()
	{
		// 4 x 4 tiles with the first tile column empty: tile 5 is all data, and so are the tiles
		// above, right and below it, but its left column borders no data.
		var mask = GenerateMask(WriteTif("gap.tif", 64, 64, (r, c) => c < 16 ? -9999f : 100));
		Assert.All(Enumerable.Range(0, 16), j => Assert.Equal((int)MaskGen_Edge.PERIMETER_L, mask[5, j * 16] & (int)MaskGen_Edge.PERIMETER_L));
	}
}
