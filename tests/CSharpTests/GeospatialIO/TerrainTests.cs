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
}
