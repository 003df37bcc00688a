/*
 * Tests the SQLite tile stores. TMSWriter builds a tile database for a bounding box, calling the
 * supplied generator only for tiles not yet stored, so a second identical call generates nothing.
 * SQLiteDataTMS writes raw tiles by layer, zoom, column and row, and a later write to the same key
 * replaces the earlier one.
 */
using Geospatial.GDALAssist;
using Geospatial.IO.TileMapService;
using Geospatial.Vectors;

namespace CSharpTests.GeospatialIO;

public class TileDatabaseTests
{
	[Fact]
	public void TmsWriterStoresEachTileOnceAndSkipsStoredOnes()
	{
		GDALSetup.InitializeMultiplatform();
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
		// Small enough to fall in one tile at each of the zooms 1 to 3.
		var bbox = new Extent(-9_000_000, -8_900_000, 4_600_000, 4_700_000);
		// Every tile the writer asks for is recorded, so both runs can be counted.
		var asked = new List<(int, int, int)>();
		// Each generated tile encodes its own zoom, column and row.
		byte[] Tile(int z, int x, int y) { asked.Add((z, x, y)); return new byte[] { (byte)z, (byte)x, (byte)y }; }

		TMSWriter.CreateOrAddTileDB(fn, bbox, "depth", "Project", "Plan", "Depth", "0,1", "0,0,255,255", "t1", 3, Tile);
		int first = asked.Count;
		TMSWriter.CreateOrAddTileDB(fn, bbox, "depth", "Project", "Plan", "Depth", "0,1", "0,0,255,255", "t1", 3, Tile);

		// The box falls in one tile at each of zooms 1 to 3, giving three requests.
		Assert.Equal(3, first);
		// The second run requests nothing new, because every tile is already stored.
		Assert.Equal(first, asked.Count);
		using var db = new SQLiteImageTMS(fn);
		var stored = db.GetAllTileDescriptions("depth");
		// The stored tiles match the requested ones exactly, in any order.
		Assert.Equal(asked.OrderBy(t => t), stored.Select(t => (t.ZoomLevel, t.Column, t.Row)).OrderBy(t => t));
		Assert.All(stored, t => Assert.Equal("t1", t.TimeName));
	}

	[Fact]
	public void DataTilesRoundTrip()
	{
		string fn = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".db");
		using var db = new SQLiteDataTMS(fn);
		db.AddIndexedRasterTable("elevation");
		db.WriteTile("elevation", 4, 3, 5, new byte[] { 1, 2, 3 });
		// Writing the same key again replaces the first payload.
		db.WriteTile("elevation", 4, 3, 5, new byte[] { 9 });
		Assert.Equal(new byte[] { 9 }, db.ReadTile("elevation", 4, 3, 5));
	}
}
