/*
 * Stores raster tiles as BLOB rows keyed by zoom, column and row in named tables of a SQLite
 * database, using the _con connection from SQLiteTiledRegion. WriteTile and ReadTile each run one
 * statement in their own transaction. StreamWriteTile instead buffers tiles in _tiles and writes
 * them in batches, one transaction per table, once MAX_TILES_CACHED is reached and again on
 * Dispose. A table must exist before tiles go to it, which AddIndexedRasterTable provides.
 */
namespace Geospatial.IO.TileMapService;

using GDALAssist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using Utility.Extensions;
using Utility.IO;

public class SQLiteDataTMS : SQLiteTiledRegion
{
    public static readonly string ZoomColumnName = "zoom_level";
    public static readonly string TileColumnName = "tile_column";
    public static readonly string TileRowName = "tile_row";
    public static readonly string DataColumnName = "tile_data";

    public SQLiteDataTMS(string filename) : base(filename)
    {
        CreateMetadataTableIfDNE();
        _tiles = new List<ByteTile>();
    }

    public void AddIndexedRasterTable(string tableName)
    {
        CreateRasterTableIfDNE(tableName);
        // INSERT OR REPLACE replaces a row only on a uniqueness conflict, and the table declares
        // no such constraint, so the index over zoom, column and row is what keeps one row per
        // tile.
        CreateUniqueIDXIfDNE(tableName + "_index", tableName, ZoomColumnName, TileColumnName, TileRowName);
    }

    private void CreateRasterTableIfDNE(string tableName)
    {
        using SQLiteTransaction transaction = _con.BeginTransaction();

        // IF NOT EXISTS lets repeated calls pass over an existing table; the column layout of that
        // table is not checked.
        string sql = "CREATE TABLE IF NOT EXISTS " + tableName + " (" + ZoomColumnName + " INT, " +
            TileColumnName + " INT, " + TileRowName + " INT, " + DataColumnName + " BLOB)";
        using SQLiteCommand command = new(sql, _con);
        command.ExecuteNonQuery();

        transaction.Commit();
    }

    public void WriteTile(string tableName, int zoom, int tileColumn, int tileRow, byte[] data)
    {
        using SQLiteTransaction transaction = _con.BeginTransaction();

        string query = "INSERT OR REPLACE INTO " + tableName + " (" + ZoomColumnName + ", " +
            TileColumnName + ", " + TileRowName + ", " + DataColumnName + ") values (@zoom, @col, @row, @img)";

        using (SQLiteCommand command = new(query, _con))
        {
            command.Parameters.AddWithValue("@zoom", zoom);
            command.Parameters.AddWithValue("@col", tileColumn);
            command.Parameters.AddWithValue("@row", tileRow);
            // Declaring the parameter as Binary stores the array as a BLOB.
            _ = command.Parameters.Add("@img", DbType.Binary).Value = data;
            _ = command.ExecuteNonQuery();
        }

        transaction.Commit();
    }

    public byte[] ReadTile(string tableName, int zoom, int tileColumn, int tileRow)
    {
        string query = "SELECT " + DataColumnName + " FROM " + tableName + " WHERE " + ZoomColumnName + "=@zoom AND " +
            TileColumnName + "=@col AND " + TileRowName + "=@row";

        byte[] data;

        using (SQLiteTransaction transaction = _con.BeginTransaction())
        {
            using (SQLiteCommand command = new(query, _con))
            {
                command.Parameters.AddWithValue("@zoom", zoom);
                command.Parameters.AddWithValue("@col", tileColumn);
                command.Parameters.AddWithValue("@row", tileRow);
                using (SQLiteDataReader reader = command.ExecuteReader())
                {
                    // Asking for a tile that is absent, or whose data is null, returns null.
                    bool read = reader.Read();
                    data = read && !reader.IsDBNull(0) ? (byte[])reader[DataColumnName] : null;
                }
            }

            transaction.Commit();
        }

        return data;
    }
    private struct ByteTile
    {
        public string TableName;
        public int Zoom;
        public int TileX;
        public int TileY;
        public byte[] RasterValues;

        public ByteTile(string tableName, int zoom, int tileX, int tileY, byte[] rasterBytes)
        {
            TableName = tableName;
            Zoom = zoom;
            TileX = tileX;
            TileY = tileY;
            RasterValues = rasterBytes;
        }
    }

    /// <summary>
    /// Holds tiles awaiting WriteCachedTiles; entries keep the caller's arrays, so changing an
    /// array before the flush changes what gets written.
    /// </summary>
    private List<ByteTile> _tiles;
    public static int MAX_TILES_CACHED = 50;

    public void StreamWriteTile(string tableName, int zoom, int tileX, int tileY, byte[] rasterVals)
    {
        _tiles.Add(new ByteTile(tableName, zoom, tileX, tileY, rasterVals));

        // With the default of 50, the fiftieth buffered call flushes every buffered tile, whatever
        // its table.
        if (_tiles.Count >= MAX_TILES_CACHED)
        {
            WriteCachedTiles();
        }
    }

    private void WriteCachedTiles()
    {
        // Grouping by table lets each table reuse a single insert command inside one transaction,
        // so a 50-tile batch over two tables needs two commits rather than fifty.
        IEnumerable<string> tableNames = _tiles.Select(tile => tile.TableName).Distinct();

        foreach (string tableName in tableNames)
        {
            string query = "INSERT OR REPLACE INTO " + tableName + " (" + ZoomColumnName + ", " +
                TileColumnName + ", " + TileRowName + ", " + DataColumnName + ") values (@zoom, @col, @row, @data)";
            using (SQLiteCommand command = new(query, _con))
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                // The placeholder values only create the named parameters; each tile overwrites
                // them before executing.
                command.Parameters.AddWithValue("@zoom", "");
                command.Parameters.AddWithValue("@col", "");
                command.Parameters.AddWithValue("@row", "");
                command.Parameters.AddWithValue("@data", "");
                command.Parameters["@data"].DbType = DbType.Binary;

                foreach (ByteTile tile in _tiles.Where(tile => tile.TableName == tableName))
                {
                    command.Parameters["@zoom"].Value = tile.Zoom;
                    command.Parameters["@col"].Value = tile.TileX;
                    command.Parameters["@row"].Value = tile.TileY;
                    command.Parameters["@data"].Value = tile.RasterValues;
                    _ = command.ExecuteNonQuery();
                }

                transaction.Commit();
            }
        }

        // The buffer is cleared only after every table is written, so if an insert throws, the
        // buffer keeps its tiles.
        _tiles.Clear();
    }

    public override void Dispose()
    {
        // Writes out tiles still below the threshold before base.Dispose runs; with an empty
        // buffer, nothing is written.
        WriteCachedTiles();
        base.Dispose();
    }
}
