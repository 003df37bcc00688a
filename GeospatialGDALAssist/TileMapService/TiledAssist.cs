/*
 * Stores map tiles in a SQLite file in two ways: image tiles keyed by time, zoom, column and row,
 * and terrain tiles keyed by zoom, column and row. Each class writes a tile either at once in its
 * own transaction, or puts it in a list that is written when its count reaches MAX_TILES_CACHED
 * and again on Dispose. The image class also keeps per-table metadata in memory, namely the
 * highest zoom seen and the geographic bounds of tiles at that zoom. It loads this metadata from
 * the file at construction and writes it back in Dispose after the last flush, together with any
 * descriptive strings added per table. Call AddIndexedRasterTable before writing so the table and
 * its unique index exist, and call Dispose so buffered tiles and metadata reach the file. The
 * static ExportToDirectory opens its own connection and writes each stored tile as a .png file
 * under time, zoom, column and row folders.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using Geospatial.IO.TileMapService;
using Geospatial.Core;
using Geospatial.Sampling;
using Geospatial.Vectors;
using Utility.Core;

namespace Geospatial.GDALAssist.TileMapService
{
    /// <summary>
    /// Image tile store: one row per time, zoom, column and row in each named raster table, plus
    /// bounds metadata written back as "&lt;table&gt;_&lt;key&gt;" entries.
    /// </summary>
    public class SQLiteImageTMS:SQLiteTiledRegion
    {
        /// <summary>
        /// Static, so it is shared by every instance. StreamWriteTile flushes when the buffer count
        /// reaches this value, so with 50 the 50th buffered call writes all 50 tiles; a value of 1
        /// or less flushes on every call.
        /// </summary>
        public static int MAX_TILES_CACHED = 50;

        #region SQL Query Strings
        /// <summary>
        /// These names are built into every SQL string by concatenation, so changing one changes
        /// the schema, and tables in existing files will no longer match.
        /// </summary>
        public const string TimeColumnName = "time";
        public const string ZoomColumnName = "zoom_level";
        public const string TileColumnName = "tile_column";
        public const string TileRowName = "tile_row";
        public const string DataColumnName = "tile_data";
        public const string MBTilesTable = "tiles";
        public const string MetadataMaxZoomName = "maxzoom";
        /// <summary>
        /// Dispose appends these to the table name after an underscore, e.g. table "depth" gives
        /// the key "depth_project_name".
        /// </summary>
        public const string MetadataProjectName = "project_name";
        public const string MetadataPlanName = "plan_name";
        public const string MetadataMapType = "map_type";
        public const string MetadataLegendValues = "legend_values";
        public const string MetadataLegendColors = "legend_rgba";
#endregion

        /// <summary>
        /// Tiles from StreamWriteTile that are not yet in the database; a query against the file
        /// will not see them until WriteCachedTiles runs.
        /// </summary>
        private List<ByteTile> _tiles;
        /// <summary>
        /// One entry per raster table, seeded by ParseMetadata and extended by UpdateMetadata; it
        /// is only persisted in Dispose.
        /// </summary>
        private List<MetadataInfo> _metadata;
        /// <summary>
        /// Keyed by table name; Item1 to Item5 hold project name, plan name, map type, legend
        /// values CSV and legend colours CSV, and Dispose reads them in that order.
        /// </summary>
        private Dictionary<string,Tuple<string,string,string,string,string>> _rasMD = new Dictionary<string, Tuple<string,string,string,string,string>>();

        public SQLiteImageTMS(string SQLiteFilename): base(SQLiteFilename)
        {
            // The metadata table must exist before ParseMetadata reads it. The unique index on
            // name allows at most one row per metadata key.
            this.CreateMetadataTableIfDNE();
            this.CreateUniqueIDXIfDNE(SQLiteTiledRegion.MetadataTable+"_index", SQLiteTiledRegion.MetadataTable,new []{"name"});
            _metadata = ParseMetadata();
            this._tiles = new List<ByteTile>();
        }

        /// <summary>
        /// For every table returned other than the metadata table, builds an entry and fills it
        /// from keys such as "&lt;table&gt;_maxzoom". A missing key leaves the constructor default
        /// (MaxZoom 1, NaN centres, inverted bounds). A key that fails to parse sets the field to
        /// 0, because TryParse writes 0 on failure. Example: "elev_maxzoom" = "14" gives MaxZoom 14
        /// for table elev.
        /// </summary>
        private List<MetadataInfo> ParseMetadata()
        {
            var retVal = new List<MetadataInfo>();
            var names = this.GetAllTables();
            var md = this.GetAllMetadata();

            foreach (var name in names)
            {
                if (name!=SQLiteTiledRegion.MetadataTable)
                {
                    var newDatum = new MetadataInfo(name);
                    var val = "";
                    if (md.TryGetValue(name+"_maxzoom",out val))
                        Int32.TryParse(val, out newDatum.MaxZoom);
                    if (md.TryGetValue(name+"_centerx",out val))
                        Single.TryParse(val, out newDatum.CenterX);
                    if (md.TryGetValue(name+"_centery",out val))
                        Single.TryParse(val, out newDatum.CenterY);
                    if (md.TryGetValue(name+"_centerz",out val))
                        Single.TryParse(val, out newDatum.CenterZ);
                    if (md.TryGetValue(name+"_bottom", out val))
                        Single.TryParse(val, out newDatum.Bottom);
                    if (md.TryGetValue(name+"_top", out val))
                        Single.TryParse(val, out newDatum.Top);
                    if (md.TryGetValue(name+"_left", out val))
                        Single.TryParse(val, out newDatum.Left);
                    if (md.TryGetValue(name+"_right", out val))
                        Single.TryParse(val, out newDatum.Right);

                    retVal.Add(newDatum);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Makes a raster table that is indexed by time, zoom, and tile so that queries run fast.
        /// </summary>
        /// <param name="tableName"></param>
        public void AddIndexedRasterTable(string tableName)
        {
            this.CreateRasterTableIfDNE(tableName);

            // The unique index over time, zoom, column and row makes the INSERT OR REPLACE writes
            // replace an existing tile with the same key instead of adding a second row.
            this.CreateUniqueIDXIfDNE(tableName+"_index",tableName,new [] {TimeColumnName, ZoomColumnName, TileColumnName, TileRowName});
        }

        /// <summary>
        /// IF NOT EXISTS makes repeat calls harmless, but an existing table keeps its old columns.
        /// Time is stored as TEXT and the image as a BLOB.
        /// </summary>
        private void CreateRasterTableIfDNE(string TableName)
        {
            using (var trans = _con.BeginTransaction())
            {
                using (var cmd = new SQLiteCommand("CREATE TABLE IF NOT EXISTS " + TableName + " (" + TimeColumnName + " TEXT, " +
                                       ZoomColumnName +" INT, " + TileColumnName + " INT, " + TileRowName+
                                       " INT, " + DataColumnName + " BLOB)", _con))
                {
                    cmd.ExecuteNonQuery();
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Backdoor for writing an image to the database without TMSRegion translations.  That's assumed to be done.
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="time"></param>
        /// <param name="zoom"></param>
        /// <param name="tileX"></param>
        /// <param name="tileY"></param>
        /// <param name="imageBytes"></param>
        public void WriteTile(string tableName, string time, int zoom, int tileX, int tileY, byte[] imageBytes)
        {
            // Bounds are updated in memory before the insert, so they include the tile even if the
            // insert then throws.
            UpdateMetadata(tableName, zoom, tileX, tileY);
            using (var trans = _con.BeginTransaction())
            {
                // Zoom, column and row go into the SQL text as integers, while time and bytes are
                // parameters. A null time is stored as "", the same as in WriteCachedTiles.
                using (var cmd = new SQLiteCommand("INSERT OR REPLACE INTO " + tableName + " (" + TimeColumnName + ", " + ZoomColumnName + ", " +
                                       TileColumnName + ", " + TileRowName + ", " + DataColumnName + ") values (@time, " + zoom + ", " + tileX + ", " + tileY + ", @img)", _con))
                {
                    cmd.Parameters.AddWithValue("@time", time ?? "");
                    cmd.Parameters.Add("@img", DbType.Binary).Value = imageBytes;
                    cmd.ExecuteNonQuery();
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Returns the key columns of every row in the table, with ImageData left null, in whatever
        /// order SQLite yields because there is no ORDER BY.
        /// </summary>
        public List<GoogleCacheTile> GetAllTileDescriptions(string tablename)
        {
            var retVal = new List<GoogleCacheTile>();

            using (var trans = _con.BeginTransaction())
            {
                using (var cmd = new SQLiteCommand("select "+TimeColumnName+","+ZoomColumnName+ "," + TileColumnName+ "," + TileRowName +" from "+tablename, _con))
                {
                    using (var sqlCMD = cmd.ExecuteReader())
                    {
                        while (sqlCMD.Read())
                        {
                            retVal.Add(new GoogleCacheTile()
                            {
                                Tablename = tablename,
                                TimeName = (string) sqlCMD[TimeColumnName],
                                ZoomLevel = (int) sqlCMD[ZoomColumnName],
                                Row = (int) sqlCMD[TileRowName],
                                Column = (int) sqlCMD[TileColumnName],
                                ImageData = null
                            });
                        }
                    }
                }

                trans.Commit();
            }

            return retVal;
        }


        /// <summary>
        /// Deletes the table from the database, and then deletes its metadata.
        /// </summary>
        /// <param name="tableName"></param>
        public void DeleteTableAndMetadata(string tableName)
        {
            // The table is dropped first, then its in-memory entry is removed so Dispose will not
            // write its keys back, and then its eight bounds and zoom keys are deleted.
            DropTable(_con,tableName);
         
            //Delete the table from the metadata area.
            var mi = _metadata.FirstOrDefault(m => m.Name == tableName);
            if (mi!=null)
                _metadata.Remove(mi);
            DeleteMetadata(tableName + "_maxzoom");
            DeleteMetadata(tableName + "_centerx");
            DeleteMetadata(tableName + "_centery");
            DeleteMetadata(tableName + "_centerz");
            DeleteMetadata(tableName + "_bottom");
            DeleteMetadata(tableName + "_top");
            DeleteMetadata(tableName + "_left");
            DeleteMetadata(tableName + "_right");
        }

        /// <summary>
        /// This is a little dangerous because it appends the tables - so use with caution.
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="time"></param>
        /// <param name="zoom"></param>
        /// <param name="tileX"></param>
        /// <param name="tileY"></param>
        /// <param name="imageBytes"></param>
        public void StreamWriteTile(string tableName, string time, int zoom, int tileX, int tileY, byte[] imageBytes)
        {
            //Update the pixel bounds and max zoom if need be, then write the imagebytes.  This happens for each stamp, but that is alright.
            UpdateMetadata(tableName, zoom, tileX, tileY);

            // The struct keeps a reference to imageBytes, not a copy, so the caller must not
            // refill that array before the buffer is flushed.
            _tiles.Add(new ByteTile(tableName, time, zoom, tileX, tileY, imageBytes));
            // Example: with MAX_TILES_CACHED 50, calls 1 to 49 only buffer, and call 50 writes all
            // 50 tiles and empties the list.
            if (_tiles.Count>=MAX_TILES_CACHED)
                WriteCachedTiles();
        }

        /// <summary>
        /// Uses one command and one transaction per distinct table name, so each table's batch
        /// commits as a unit, in insertion order. On an empty buffer the loop does nothing, which
        /// lets Dispose call this without checking.
        /// </summary>
        private void WriteCachedTiles()
        {
            foreach (var tableName in _tiles.Select(tile => tile.TableName).Distinct())
            {
                using (var cmd = new SQLiteCommand("INSERT OR REPLACE INTO " + tableName + " (" + TimeColumnName + ", " + ZoomColumnName + ", " +
                                        TileColumnName + ", " + TileRowName + ", " + DataColumnName + ") values (@time, @zoom, @col, @row, @img)", _con))
                {
                    using (var trans = _con.BeginTransaction())
                    {
                        // The placeholder values only create the parameters; each tile then
                        // overwrites them, and the Binary type makes the image go in as a BLOB.
                        cmd.Parameters.AddWithValue("@time", "");
                        cmd.Parameters.AddWithValue("@zoom", "");
                        cmd.Parameters.AddWithValue("@col", "");
                        cmd.Parameters.AddWithValue("@row", "");
                        cmd.Parameters.AddWithValue("@img", "");
                        cmd.Parameters["@img"].DbType = DbType.Binary;
                        foreach (var tile in _tiles.Where(tile => tile.TableName == tableName))
                        {
                            cmd.Parameters["@time"].Value = tile.Time ?? "";
                            cmd.Parameters["@zoom"].Value = tile.Zoom;
                            cmd.Parameters["@col"].Value = tile.TileX;
                            cmd.Parameters["@row"].Value = tile.TileY;
                            cmd.Parameters["@img"].Value = tile.ImageBytes;

                            cmd.ExecuteNonQuery();
                        }
                        trans.Commit();
                    }
                }
            }
            // The list is cleared only after every table has committed. If one throws, the buffer
            // is kept, including tiles already committed for earlier tables; a later flush inserts
            // those again and the unique index replaces the duplicates.
            _tiles.Clear();
        }

        /// <summary>
        /// Tracks bounds only for tiles at the highest zoom seen. A higher zoom raises MaxZoom and
        /// resets the bounds, an equal zoom widens them, and a lower zoom is ignored. Example: a
        /// new entry starts at MaxZoom 1, so a zoom 3 tile sets MaxZoom 3 with that tile's extent,
        /// and a later zoom 2 tile changes nothing. A zoom 0 tile in a new entry is also ignored.
        /// </summary>
        private void UpdateMetadata(string tableName, int zoom, int tileX, int tileY)
        {
            var mi = _metadata.FirstOrDefault(item => item.Name == tableName);
            if (null == mi)
            {
                mi = new MetadataInfo(tableName);
                _metadata.Add(mi);
            }

            //Get the metadata into a table like structure that I can use.
            if (zoom > mi.MaxZoom)
            {
                mi.MaxZoom = zoom;
                mi.ResetBounds();
            }

            if (zoom == mi.MaxZoom)
            {
                // Projects the tile's Mercator box from EPSG 900913 to 4326, so the bounds are
                // degrees, with Y as latitude and X as longitude. The first tile after a reset
                // replaces the MaxValue and MinValue sentinels.
                var mercExtent = MercatorTiledRegion.GetTileMercatorBBox(zoom, tileX, tileY);
                var geoExtent = Projector.GetBoundingBox(mercExtent, new EPSGProjection(900913), new EPSGProjection(4326), 6);
                mi.Bottom = (float) Math.Min(mi.Bottom, geoExtent.LowerLeft.Y);
                mi.Top = (float) Math.Max(mi.Top, geoExtent.UpperLeft.Y);
                mi.Left = (float) Math.Min(mi.Left, geoExtent.LowerLeft.X);
                mi.Right = (float) Math.Max(mi.Right, geoExtent.LowerRight.X);
            }
        }

        /// <summary>
        /// Creates a view named "tiles" showing one time slice of RasterName. The time is wrapped
        /// in double quotes with inner quotes doubled, e.g. a"b becomes "a""b". If the view already
        /// exists it is left as it was, still pointing at its earlier table and time.
        /// </summary>
        protected static void CreateTilesView(SQLiteConnection con, string RasterName, string Time)
        {
            using(var trans = con.BeginTransaction())
            {
                var cmdTileView = new SQLiteCommand("CREATE VIEW IF NOT EXISTS " + SQLiteImageTMS.MBTilesTable + " as select " +
                                                ZoomColumnName + ", " + TileColumnName + ", " + TileRowName + ", " +
                                                DataColumnName + " from " + RasterName + " where "+SQLiteImageTMS.TimeColumnName+"="+"\""+(Time ?? "").Replace("\"", "\"\"")+"\"", con);
                cmdTileView.ExecuteNonQuery();
                cmdTileView.Dispose();
                trans.Commit();
            }            
        }

        /// <summary>
        /// Replaces any earlier entry for the table. The values are held until Dispose and are
        /// written only if the table also has an entry in _metadata.
        /// </summary>
        public void AddRASMetadata(string table, string pjctName, string planName, string mapType, string legendValsCSV, string legendColsCSV)
        {
            if (this._rasMD.ContainsKey(table))
                this._rasMD.Remove(table);
            this._rasMD.Add(table, new Tuple<string, string, string, string, string>(pjctName, planName, mapType, legendValsCSV, legendColsCSV));
        }
        
        /// <summary>
        /// Every write here goes through _con, so the flush and the metadata writes happen before
        /// base.Dispose.
        /// </summary>
        public override void Dispose()
        {
            //Make sure that the remaining cached tiles are written before calculating metadata.
            this.WriteCachedTiles();

            //Write the imagery specific metadata
            foreach (var mi in _metadata)
            {
                //Until I figure out how these should be calculated and what they mean, just kind of randomly calculate them from the extents
                mi.CenterX = (mi.Left + mi.Right) / 2;
                // Midpoint of the bounds, e.g. Left -10 and Right 10 give CenterX 0. If no tile
                // reached MaxZoom, the sentinels cancel (MaxValue + MinValue = 0), giving centre
                // 0, and the extreme float values are written as bounds.
                mi.CenterY = (mi.Bottom + mi.Top) / 2;
                mi.CenterZ = 11;

                // ToString and the TryParse calls in ParseMetadata both use the current culture.
                // Values round-trip under the same culture, but under one with a different decimal
                // separator they may fail to parse and become 0.
                this.WriteMetadata(mi.Name+"_maxzoom",mi.MaxZoom.ToString());
                this.WriteMetadata(mi.Name+"_centerx", mi.CenterX.ToString());
                this.WriteMetadata(mi.Name+"_centery",mi.CenterY.ToString());
                this.WriteMetadata(mi.Name+"_centerz",mi.CenterZ.ToString());
                this.WriteMetadata(mi.Name+"_bottom",mi.Bottom.ToString());
                this.WriteMetadata(mi.Name+"_top",mi.Top.ToString());
                this.WriteMetadata(mi.Name+"_left",mi.Left.ToString());
                this.WriteMetadata(mi.Name+"_right",mi.Right.ToString());

                // Only tables that also have an entry in _metadata get their descriptive keys
                // written.
                if (_rasMD.ContainsKey(mi.Name))
                {
                    var rasMI = _rasMD[mi.Name];
                    WriteMetadata(mi.Name+ "_"+ MetadataProjectName, rasMI.Item1);
                    WriteMetadata(mi.Name + "_" + MetadataPlanName, rasMI.Item2);
                    WriteMetadata(mi.Name + "_" + MetadataMapType, rasMI.Item3);
                    WriteMetadata(mi.Name + "_" + MetadataLegendValues, rasMI.Item4);
                    WriteMetadata(mi.Name + "_" + MetadataLegendColors, rasMI.Item5);
                }
            }

            base.Dispose();
        }

    

        /// <summary>
        /// This static method operates outside the connection.
        /// </summary>
        /// <param name="SQLiteFilename"></param>
        /// <param name="RasterTableName"></param>
        /// <param name="DestinationFolder"></param>
        public static void ExportToDirectory(string SQLiteFilename, string RasterTableName, string DestinationFolder)
        {
            // The name is normalised with FormatTablename before it goes into the select.
            RasterTableName = SQLiteTiledRegion.FormatTablename(RasterTableName);

            //Make sure that the file exists or the result is trash.
            if (!File.Exists(SQLiteFilename))
                throw new Exception(SQLiteFilename + " does not exist.");    
            
            //Make sure that the Destination Folder ends in a "\"
            if (DestinationFolder.Last() != '\\' && DestinationFolder.Last() != '/')
                DestinationFolder += Path.DirectorySeparatorChar;

            //Make the directory for the destination if it does not exist;
            if (!Directory.Exists(DestinationFolder))
                Directory.CreateDirectory(DestinationFolder);

            // The full destination root, ending in a separator, is used below to reject tile paths
            // that resolve outside it.
            var destinationRoot = Path.GetFullPath(DestinationFolder);

            //Open a connection to the SQLite File.
            using (var con = new SQLiteConnection("Data Source=" + SQLiteFilename))
            {
                con.Open();
                // The transaction only wraps the reading of rows.
                using (var trans = con.BeginTransaction())
                {
                    var cmd = new SQLiteCommand("select * from " + RasterTableName, con);
                    var reader = cmd.ExecuteReader();
                    while (reader.Read())
                    {
                        var row = (int) reader[TileRowName];
                        var column = (int) reader[TileColumnName];
                        var zoom = (int) reader[ZoomColumnName];
                        var time = (string) reader[TimeColumnName];
                        var bytes = (byte[]) reader[DataColumnName];

                        // Layout is time/zoom/column/row.png, e.g. time t1, zoom 5, column 10, row
                        // 12 gives <dest>/t1/5/10/12.png. The extension is always .png whatever
                        // the bytes hold.
                        var path = Path.GetFullPath(DestinationFolder + time + Path.DirectorySeparatorChar + zoom +
                                   Path.DirectorySeparatorChar + column + Path.DirectorySeparatorChar + row+".png");

                        // The time value becomes a folder name, so a value such as "../x" resolves
                        // outside the root; that row throws and stops the export. The comparison
                        // ignores case.
                        if (!path.StartsWith(destinationRoot, StringComparison.OrdinalIgnoreCase))
                            throw new Exception("Tile time value '" + time + "' resolves outside of " + DestinationFolder + ".");

                        if (!Directory.Exists(Path.GetDirectoryName(path)))
                            Directory.CreateDirectory(Path.GetDirectoryName(path));

                        // Files that already exist are kept, so rerunning the export after tiles
                        // change leaves the old images in place.
                        if (!File.Exists(path))
                            File.WriteAllBytes(path, bytes);
                    }
                    reader.Close();
                    cmd.Dispose();

                    trans.Commit();
                }
            }
        }

        /// <summary>
        /// In-memory metadata for one raster table. Bounds start inverted so that the first Min or
        /// Max replaces them.
        /// </summary>
        private class MetadataInfo
        {
            public string Name;
            public Int32 MaxZoom;
            public Single CenterX;
            public Single CenterY;
            public Single CenterZ;
            public Single Bottom;
            public Single Top;
            public Single Left;
            public Single Right;

            public MetadataInfo(string tableName)
            {
                this.Name = tableName;
                this.MaxZoom = 1;
                CenterX = Single.NaN;
                CenterY = Single.NaN;
                CenterZ = Single.NaN;
                this.ResetBounds();
            }

            /// <summary>
            /// Called on construction and whenever MaxZoom rises, so bounds cover only tiles at the
            /// current MaxZoom.
            /// </summary>
            public void ResetBounds()
            {
                Bottom = Single.MaxValue;
                Top = Single.MinValue;
                Left = Single.MaxValue;
                Right = Single.MinValue;
            }
        }

        /// <summary>
        /// One pending write held in _tiles until WriteCachedTiles runs.
        /// </summary>
        private struct ByteTile
        {
            public string TableName;
            public string Time;
            public int Zoom;
            public int TileX;
            public int TileY;
            public byte[] ImageBytes;

            public ByteTile(string tableName, string time, int zoom, int tileX, int tileY, byte[] imageBytes)
            {
                this.TableName = tableName;
                this.Time = time;
                this.Zoom = zoom;
                this.TileX = tileX;
                this.TileY = tileY;
                this.ImageBytes = imageBytes;
            }
        }
    }

    /// <summary>
    /// Terrain tile store with the same buffered-write pattern but no time column. Nothing here
    /// creates or updates per-table metadata beyond creating the metadata table.
    /// </summary>
    public class SQLiteTerrainTMS: SQLiteTiledRegion
    {
        public static readonly string ZoomColumnName = "zoom_level";
        public static readonly string TileColumnName = "tile_column";
        public static readonly string TileRowName = "tile_row";
        public static readonly string DataColumnName = "tile_data";

        /// <summary>
        /// This is separate from the image class's limit of the same name, so setting one does not
        /// change the other.
        /// </summary>
        public static int MAX_TILES_CACHED = 50;
        private struct ByteTile
        {
            public string TableName;
            public int Zoom;
            public int TileX;
            public int TileY;
            public byte[] RasterValues;

            public ByteTile(string tableName, int zoom, int tileX, int tileY, byte[] rasterBytes)
            {
                this.TableName = tableName;
                this.Zoom = zoom;
                this.TileX = tileX;
                this.TileY = tileY;
                this.RasterValues = rasterBytes;
            }
        }


        private List<ByteTile> _tiles;

        public SQLiteTerrainTMS(string SQLiteFilename) : base(SQLiteFilename)
        {
            CreateMetadataTableIfDNE();

            this._tiles = new List<ByteTile>();
        }

       
        /// <summary>
        /// Makes a raster table that is indexed by zoom and tile so that queries run fast.
        /// </summary>
        /// <param name="tableName"></param>
        public void AddIndexedRasterTable(string tableName)
        {
            CreateRasterTableIfDNE(tableName);

            // The unique index on zoom, column and row allows one tile per position, so later
            // writes replace earlier ones.
            this.CreateUniqueIDXIfDNE(tableName +"_index",tableName,new[]{ZoomColumnName, TileColumnName, TileRowName });
        }

        private void CreateRasterTableIfDNE(string TableName)
        {
            using (var trans = _con.BeginTransaction())
            {
                SQLiteCommand cmd = new SQLiteCommand("CREATE TABLE IF NOT EXISTS " + TableName + " (" + ZoomColumnName + " INT, " + TileColumnName + " INT, " + TileRowName + " INT, " + DataColumnName + " BLOB)", _con);
                cmd.ExecuteNonQuery();
                cmd.Dispose();
                trans.Commit();
            }
        }

        /// <summary>
        /// Writes at once and does not flush the buffer first. If the same position is still
        /// buffered, the later flush replaces this write.
        /// </summary>
        public void WriteTile(string tableName, int Zoom, int TileColumn, int TileRow, Byte[] data)
        {
            using (var trans = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand("INSERT OR REPLACE INTO " + tableName + " (" + ZoomColumnName + ", " + TileColumnName + ", " +
                                       TileRowName + ", " + DataColumnName + ") values (" + Zoom + ", " + TileColumn + ", " + TileRow + ", @img)", _con))
                {
                    cmd.Parameters.Add("@img", DbType.Binary).Value = data;

                    cmd.ExecuteNonQuery();
                }
                trans.Commit();
            }
        }

        /// <summary>
        /// Zoom, column and row are put into the query as integers. The data column of the row read
        /// is returned, and with the unique index there is at most one match. Buffered tiles are
        /// not visible here until they are flushed.
        /// </summary>
        public byte[] ReadTile(string tableName, int Zoom, int TileColumn, int TileRow)
        {
            string QueryText = "SELECT "+DataColumnName+" FROM " + tableName + " WHERE " + SQLiteTerrainTMS.ZoomColumnName + "=" + Zoom + " AND " + SQLiteTerrainTMS.TileColumnName + "=" +
                               TileColumn + " AND " + SQLiteTerrainTMS.TileRowName + "=" + TileRow;
            byte[] tileBytes;
            using (var trans = _con.BeginTransaction())
            {
                using (var cmd = new SQLiteCommand(QueryText, _con))
                {
                    using (var reader = cmd.ExecuteReader())
                    {
                        reader.Read();
                        tileBytes = (byte[])reader[SQLiteTerrainTMS.DataColumnName];
                    }
                }
                trans.Commit();
            }
            return tileBytes;
        }

        /// <summary>
        /// This is a little dangerous because it appends the tables - so use with caution.
        /// </summary>
        /// <param name="tableName"></param>
        /// <param name="zoom"></param>
        /// <param name="tileX"></param>
        /// <param name="tileY"></param>
        /// <param name="rasterVals"></param>
        public void StreamWriteTile(string tableName, int zoom, int tileX, int tileY, byte[] rasterVals)
        {
            // As in the image class, only the array reference is buffered.
            _tiles.Add(new ByteTile(tableName, zoom, tileX, tileY, rasterVals));
            if (_tiles.Count>=MAX_TILES_CACHED)
                WriteCachedTiles();
        }

        /// <summary>
        /// Same per-table batching as the image class: one command and transaction per table name,
        /// and the list is cleared after all tables commit.
        /// </summary>
        private void WriteCachedTiles()
        {
            foreach (var tableName in _tiles.Select(tile=>tile.TableName).Distinct())
            {
                using (SQLiteCommand cmd = new SQLiteCommand("INSERT OR REPLACE INTO " + tableName + " (" + ZoomColumnName + ", " + TileColumnName + ", " +
                               TileRowName + ", " + DataColumnName + ") values (@zoom, @col, @row, @data)", _con))
                {
                    using (var trans = _con.BeginTransaction())
                    {
                        cmd.Parameters.AddWithValue("@zoom", "");
                        cmd.Parameters.AddWithValue("@col", "");
                        cmd.Parameters.AddWithValue("@row", "");
                        cmd.Parameters.AddWithValue("@data", "");
                        cmd.Parameters["@data"].DbType = DbType.Binary;

                        foreach (var tile in _tiles.Where(tile => tile.TableName == tableName))
                        {
                            cmd.Parameters["@zoom"].Value = tile.Zoom;
                            cmd.Parameters["@col"].Value = tile.TileX;
                            cmd.Parameters["@row"].Value = tile.TileY;
                            cmd.Parameters["@data"].Value = tile.RasterValues;

                            cmd.ExecuteNonQuery();
                        }
                        trans.Commit();
                    }
                }
            }
            _tiles.Clear();
        }

    
        /// <summary>
        /// The flush uses _con, so it must run before base.Dispose.
        /// </summary>
        public override void Dispose()
        {
            //Make sure that the remaining cached tiles are written.
            this.WriteCachedTiles();
            base.Dispose();
        }
    }
}
