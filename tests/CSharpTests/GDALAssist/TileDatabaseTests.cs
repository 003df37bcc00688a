using Geospatial.GDALAssist;
using Geospatial.GDALAssist.TileMapService;
using Geospatial.Vectors;

namespace CSharpTests.GDALAssist;

[Collection("GDAL")]
public class TileDatabaseTests
{
	public TileDatabaseTests() => GDALSetup.InitializeMultiplatform();

	[Fact]
	public void WritesTilesOnceAndExportsThem()
	{
		string dir = GdalInputs.NewFolder();
		string db = Path.Combine(dir, "tiles.sqlite");
		// A small box just east of the origin, in web Mercator metres.
		var box = new Extent(1000, 2000, 1000, 2000);
		int requests = 0;
		byte[] Tile(int z, int x, int y) { requests++; return new byte[] { (byte)z, (byte)x, (byte)y }; }

		TMSWriter.CreateOrAddTileDB(db, box, "depth", "p", "plan", "depth", "0,1", "0,0,0,255", "t1", 2, Tile);
		Assert.Equal(2, requests);
		TMSWriter.CreateOrAddTileDB(db, box, "depth", "p", "plan", "depth", "0,1", "0,0,0,255", "t1", 2, Tile);
		Assert.Equal(2, requests);

		using (var tms = new SQLiteImageTMS(db))
			Assert.Equal(new[] { (1, 1, 0), (2, 2, 1) }, tms.GetAllTileDescriptions("depth").Select(t => (t.ZoomLevel, t.Column, t.Row)).OrderBy(t => t));

		SQLiteImageTMS.ExportToDirectory(db, "depth", Path.Combine(dir, "export"));
		Assert.Equal(new byte[] { 2, 2, 1 }, File.ReadAllBytes(Path.Combine(dir, "export", "t1", "2", "2", "1.png")));
		Directory.Delete(dir, true);
	}

	[Fact]
	public void TilesWrittenWithoutATimeReadBack()
	{
		string dir = GdalInputs.NewFolder();
		string db = Path.Combine(dir, "tiles.sqlite");
		var box = new Extent(1000, 2000, 1000, 2000);

		TMSWriter.CreateOrAddTileDB(db, box, "depth", "p", "plan", "depth", "0,1", "0,0,0,255", null, 2, (z, x, y) => new byte[] { (byte)z });

		using (var tms = new SQLiteImageTMS(db))
			Assert.Equal(new[] { ("", 1), ("", 2) }, tms.GetAllTileDescriptions("depth").Select(t => (t.TimeName, t.ZoomLevel)).OrderBy(t => t.ZoomLevel));
		Directory.Delete(dir, true);
	}
}
