/*
 * Stores map image tiles in a SQLite file, with one table per dataset keyed by time, zoom, column
 * and row, and keeps each table's highest zoom and bounds in a name/value metadata table. The
 * constructor loads that metadata into MetadataInfo objects. Each tile write then widens the
 * table's bounds in memory through UpdateMetadata, while StreamWriteTile buffers tiles and writes
 * them in batches. Dispose writes the remaining buffer first and then writes the bounds, centers
 * and any RAS metadata, so in this class metadata reaches the file only on disposal.
 * ExportToDirectory separately copies one table's tiles into a folder tree of PNG files.
 */
using System;
using System.Collections.Generic;
using Utility.Extensions;
using System.Data.SQLite;
using Geospatial.Vectors;
using Geospatial.GDALAssist;
using System.Linq;

namespace Geospatial.IO.TileMapService
{
    public class SQLiteImageTMS : SQLiteTiledRegion
    {
        public const string TimeColumnName = "time";
        public const string ZoomColumnName = "zoom_level";
        public const string TileColumnName = "tile_column";
        public const string TileRowName = "tile_row";

        public const string DataColumnName = "tile_data";
        public const string MBTilesTable = "tiles";

        public const string MetadataMaxZoomName = "maxzoom";

        public const string MetadataProjectName = "project_name";
        public const string MetadataPlanName = "plan_name";
        public const string MetadataMapType = "map_type";
        public const string MetadataLegendValues = "legend_values";
        public const string MetadataLegendColors = "legend_rgba";

        /// <summary>
        /// Tiles queued by StreamWriteTile that are not yet in the database; WriteCachedTiles
        /// empties it, and DeleteTableAndMetadata drops entries for a removed table.
        /// </summary>
        private List<ByteTile> _tiles;
        /// <summary>
        /// One entry per raster table, loaded at construction and updated by every tile write;
        /// Dispose writes each entry back under "&lt;table&gt;_&lt;field&gt;" keys.
        /// </summary>
        private List<MetadataInfo> _metadata;

        /// <summary>
        /// Buffer size that triggers a write: with 50, the 50th buffered tile causes all 50 to be
        /// inserted and the list cleared.
        /// </summary>
        public static int MAX_TILES_CACHED = 50;

        /// <summary>
        /// Per-table project, plan, map type, legend values and legend colors, in that order; they
        /// are written only in Dispose, and only for tables that also have a MetadataInfo entry.
        /// </summary>
        private Dictionary<string, Tuple<string, string, string, string, string>> _rasMD = new Dictionary<string, Tuple<string, string, string, string, string>>();

        #region Constructors
        /// <summary>
        /// The unique index on name must exist before metadata is read, and the metadata is loaded
        /// here so new tiles extend the bounds already stored rather than starting from empty ones.
        /// </summary>
        public SQLiteImageTMS(string filename) : base(filename)
        {
            CreateMetadataTableIfDNE();
            CreateUniqueIDXIfDNE(MetadataTable + "_index", MetadataTable, "name");

            _metadata = ParseMetadata();

            _tiles = new List<ByteTile>();
        }
        #endregion

        #region Manage SQLite table
        /// <summary>
        /// Builds a MetadataInfo for every table except the metadata table, filling fields from
        /// keys of the form "&lt;table&gt;_&lt;field&gt;"; a missing key leaves the constructor's
        /// default, so MaxZoom stays 1 and bounds stay at the ResetBounds sentinels.
        /// </summary>
        private List<MetadataInfo> ParseMetadata()
        {
            List<MetadataInfo> retVal = new List<MetadataInfo>();

            List<string> tableNames = GetAllTables();
            Dictionary<string, string> allMDs = GetAllMetadata();

            foreach (string tn in tableNames)
            {
                if (tn != MetadataTable)
                {
                    MetadataInfo tmpInfo = new MetadataInfo(tn);
                    string tmp;
                    // TryParse writes its out argument even on failure, so a stored value that
                    // does not parse sets the field to 0.
                    if (allMDs.TryGetValue(tn + "_" + MetadataMaxZoomName, out tmp)) int.TryParse(tmp, out tmpInfo.MaxZoom);
                    if (allMDs.TryGetValue(tn + "_" + "centerx", out tmp)) float.TryParse(tmp, out tmpInfo.CenterX);
                    if (allMDs.TryGetValue(tn + "_" + "centery", out tmp)) float.TryParse(tmp, out tmpInfo.CenterY);
                    if (allMDs.TryGetValue(tn + "_" + "centerz", out tmp)) float.TryParse(tmp, out tmpInfo.CenterZ);
                    if (allMDs.TryGetValue(tn + "_" + "bottom", out tmp)) float.TryParse(tmp, out tmpInfo.Bottom);
                    if (allMDs.TryGetValue(tn + "_" + "top", out tmp)) float.TryParse(tmp, out tmpInfo.Top);
                    if (allMDs.TryGetValue(tn + "_" + "left", out tmp)) float.TryParse(tmp, out tmpInfo.Left);
                    if (allMDs.TryGetValue(tn + "_" + "right", out tmp)) float.TryParse(tmp, out tmpInfo.Right);

                    retVal.Add(tmpInfo);
                }
            }

            return retVal;
        }
        /// <summary>
        /// The unique index over time, zoom, column and row is what lets the INSERT OR REPLACE
        /// statements below overwrite a tile at the same key instead of adding a second row.
        /// </summary>
        public void AddIndexedRasterTable(string tableName)
        {
            CreateRasterTableIfDNE(tableName);
            CreateUniqueIDXIfDNE(tableName + "_index", tableName, TimeColumnName, ZoomColumnName, TileColumnName, TileRowName);
        }
        private void CreateRasterTableIfDNE(string TableName)
        {
            using (var tr = _con.BeginTransaction())
            {
                //create table
                string tmp = "CREATE TABLE IF NOT EXISTS " + TableName + " (" + TimeColumnName + " TEXT, " + ZoomColumnName + " INT, " + TileColumnName + " INT, " + TileRowName + " INT, " + DataColumnName + " BLOB)";
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.ExecuteNonQuery();

                }
                tr.Commit();
            }
        }

        /// <summary>
        /// Writes one tile at once in its own transaction, bypassing the buffer; a null time is
        /// stored as an empty string.
        /// </summary>
        public void WriteTile(string tableName, string time, int zoom, int tileX, int tileY, byte[] imageBytes)
        {
            UpdateMetadata(tableName, zoom, tileX, tileY);

            using (var tr = _con.BeginTransaction())
            {
                // Zoom and tile indices are integers and are placed directly in the SQL, while the
                // time text and image bytes are passed as parameters.
                string tmp = "INSERT OR REPLACE INTO " + tableName + " (" + TimeColumnName + ", " + ZoomColumnName + ", " + TileColumnName + ", " + TileRowName + ", " + DataColumnName +
                            ") values (@time, " + zoom.ToString() + ", " + tileX.ToString() + ", " + tileY.ToString() + ", @img)";
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.Parameters.AddWithValue("@time", time ?? "");
                    com.Parameters.Add("@img", System.Data.DbType.Binary).Value = imageBytes;
                    com.ExecuteNonQuery();
                }
                tr.Commit();
            }
        }
        /// <summary>
        /// Returns only the keys of every tile in the table, with ImageData left null, so callers
        /// can test whether a tile exists without loading the image bytes.
        /// </summary>
        public List<GoogleCacheTile> GetAllTileDescriptions(string tablename)
        {
            List<GoogleCacheTile> retVal = new List<GoogleCacheTile>();

            using (var tr = _con.BeginTransaction())
            {
                string tmp = "select " + TimeColumnName + "," + ZoomColumnName + "," + TileColumnName + "," + TileRowName + " from " + tablename;
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    using (var reader = com.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            retVal.Add(new GoogleCacheTile()
                            {
                                Tablename = tablename,
                                TimeName = (string)reader[TimeColumnName],
                                ZoomLevel = (int)reader[ZoomColumnName],
                                Row = (int)reader[TileRowName],
                                Column = (int)reader[TileColumnName],
                                ImageData = null
                            });
                        }
                    }
                }
                tr.Commit();
            }
            return retVal;
        }

        /// <summary>
        /// Besides dropping the table, this removes its buffered tiles and its in-memory metadata
        /// so that Dispose neither inserts into nor writes keys for the dropped table, and then
        /// deletes the eight stored bound and zoom keys.
        /// </summary>
        public void DeleteTableAndMetadata(string tableName)
        {
            DropTable(_con, tableName);
            _tiles.RemoveAll(t => t.TableName == tableName);

            MetadataInfo info = _metadata.FirstOrDefault(m => m.Name == tableName);
            if (info != null) _metadata.Remove(info);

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
        /// Metadata is updated immediately but the bytes are only queued; tiles still below the
        /// threshold are written by Dispose.
        /// </summary>
        public void StreamWriteTile(string tableName, string time, int zoom, int tileX, int tileY, byte[] imageBytes)
        {
            UpdateMetadata(tableName, zoom, tileX, tileY);

            _tiles.Add(new ByteTile(tableName, time, zoom, tileX, tileY, imageBytes));

            if (_tiles.Count >= MAX_TILES_CACHED)
            {
                WriteCachedTiles();
            }
        }
        /// <summary>
        /// Runs one command and one transaction per distinct table name, reusing the same parameter
        /// objects and only changing their values for each tile.
        /// </summary>
        private void WriteCachedTiles()
        {
            IEnumerable<string> tableNames = _tiles.Select(tile => tile.TableName).Distinct();

            foreach (string tableName in tableNames)
            {
                string tmp = "INSERT OR REPLACE INTO " + tableName + " (" + TimeColumnName + ", " + ZoomColumnName + ", " + TileColumnName + ", " + TileRowName + ", " + DataColumnName +
                                ") values (@time, @zoom, @col, @row, @img)";

                using (var com = new SQLiteCommand(tmp, _con))
                {
                    //set all parameters with empty values
                    using (var tr = _con.BeginTransaction())
                    {
                        // The parameters are created once with placeholder values, and @img is
                        // switched to a binary type so the byte arrays assigned in the loop are
                        // stored as blobs.
                        com.Parameters.AddWithValue("@time", "");
                        com.Parameters.AddWithValue("@zoom", "");
                        com.Parameters.AddWithValue("@col", "");
                        com.Parameters.AddWithValue("@row", "");
                        com.Parameters.AddWithValue("@img", "");
                        com.Parameters["@img"].DbType = System.Data.DbType.Binary;

                        foreach (ByteTile tile in _tiles.Where(tile => tile.TableName == tableName))
                        {
                            com.Parameters["@time"].Value = tile.Time ?? "";
                            com.Parameters["@zoom"].Value = tile.Zoom;
                            com.Parameters["@col"].Value = tile.TileX;
                            com.Parameters["@row"].Value = tile.TileY;
                            com.Parameters["@img"].Value = tile.ImageBytes;

                            com.ExecuteNonQuery();
                        }
                        tr.Commit();
                    }
                }
            }

            // Cleared only after every table has been written.
            _tiles.Clear();
        }
        #endregion

        #region Private Helpers
        /// <summary>
        /// Tracks bounds only for tiles at the highest zoom seen. For example, if MaxZoom is 3 and
        /// a zoom 5 tile arrives, MaxZoom becomes 5, the bounds are reset, and that tile's box
        /// becomes the whole extent. A later zoom 4 tile for the same table then leaves the bounds
        /// unchanged.
        /// </summary>
        private void UpdateMetadata(string tableName, int zoom, int tileX, int tileY)
        {
            MetadataInfo info = _metadata.FirstOrDefault(item => item.Name == tableName);
            if (info == null)
            {
                info = new MetadataInfo(tableName);
                _metadata.Add(info);
            }

            if (zoom > info.MaxZoom)
            {
                info.MaxZoom = zoom;
                // Resetting is needed because bounds gathered at a coarser zoom would otherwise
                // stay mixed into the finer zoom's extent.
                info.ResetBounds();
            }

            if (zoom == info.MaxZoom)
            {
                // The tile's box in Mercator coordinates is converted to latitude and longitude
                // before it is merged, so the stored bounds are in degrees.
                Extent rangeGoog = MercatorTiledRegion.GetTileMercatorBBox(zoom, tileX, tileY);
                Extent rangeLatLong = Projector.GetBoundingBox(rangeGoog, new EPSGProjection(900913), new EPSGProjection(4326), 6);
                info.Bottom = (float)Math.Min(info.Bottom, rangeLatLong.LowerLeft.Y);
                info.Top = (float)Math.Max(info.Top, rangeLatLong.UpperLeft.Y);
                info.Left = (float)Math.Min(info.Left, rangeLatLong.LowerLeft.X);
                info.Right = (float)Math.Max(info.Right, rangeLatLong.LowerRight.X);
            }
        }
        /// <summary>
        /// Creates a view named tiles that shows one time slice of a raster table without the time
        /// column. Because the view is created only if absent, an existing view keeps its earlier
        /// raster and time.
        /// </summary>
        protected static void CreateTilesView(SQLiteConnection con, string RasterName, string Time)
        {
            using (var tr = con.BeginTransaction())
            {
                // Single quotes in the time are doubled so the value stays a single SQL string
                // literal.
                string tmp = "CREATE VIEW IF NOT EXISTS tiles as select " + ZoomColumnName + ", " + TileColumnName + ", " + TileRowName + ", " + DataColumnName + " from " + RasterName +
                    " where " + TimeColumnName + "='" + (Time ?? "").Replace("'", "''") + "'";
                var com = new SQLiteCommand(tmp, con);
                com.ExecuteNonQuery();
                com.Dispose();

                tr.Commit();
            }
        }
        #endregion

        #region Public Interface
        /// <summary>
        /// Replaces any earlier entry for the same table; nothing is written until Dispose.
        /// </summary>
        public void AddRASMetadata(string table, string pjctName, string planName, string mapType, string legendValsCSV, string legendColsCSV)
        {
            if (_rasMD.ContainsKey(table)) _rasMD.Remove(table);
            _rasMD.Add(table, new Tuple<string, string, string, string, string>(pjctName, planName, mapType, legendValsCSV, legendColsCSV));
        }
        public override void Dispose()
        {
            // Buffered tiles are written before the metadata, and all writes here happen before
            // base.Dispose runs.
            WriteCachedTiles();            

            foreach (MetadataInfo tInfo in _metadata)
            {
                // Centers are the midpoints of the bounds, e.g. Left -10 and Right 20 give CenterX
                // 5; a table with no bounds yet gives float.MaxValue + float.MinValue over 2,
                // which is 0.
                tInfo.CenterX = (tInfo.Left + tInfo.Right) / 2.0f;
                tInfo.CenterY = (tInfo.Bottom + tInfo.Top) / 2.0f;
                tInfo.CenterZ = 11;

                WriteMetadata(tInfo.Name + "_" + MetadataMaxZoomName, tInfo.MaxZoom.ToString());
                WriteMetadata(tInfo.Name + "_" + "centerx", tInfo.CenterX.ToString());
                WriteMetadata(tInfo.Name + "_" + "centery", tInfo.CenterY.ToString());
                WriteMetadata(tInfo.Name + "_" + "centerz", tInfo.CenterZ.ToString());
                WriteMetadata(tInfo.Name + "_" + "bottom", tInfo.Bottom.ToString());
                WriteMetadata(tInfo.Name + "_" + "top", tInfo.Top.ToString());
                WriteMetadata(tInfo.Name + "_" + "left", tInfo.Left.ToString());
                WriteMetadata(tInfo.Name + "_" + "right", tInfo.Right.ToString());

                if (_rasMD.ContainsKey(tInfo.Name))
                {
                    Tuple<string, string, string, string, string> rasMD = _rasMD[tInfo.Name];
                    WriteMetadata(tInfo.Name + "_" + MetadataProjectName, rasMD.Item1);
                    WriteMetadata(tInfo.Name + "_" + MetadataPlanName, rasMD.Item2);
                    WriteMetadata(tInfo.Name + "_" + MetadataMapType, rasMD.Item3);
                    WriteMetadata(tInfo.Name + "_" + MetadataLegendValues, rasMD.Item4);
                    WriteMetadata(tInfo.Name + "_" + MetadataLegendColors, rasMD.Item5);
                }
            }
            base.Dispose();
        }
        #endregion

        #region Static Methods
        /// <summary>
        /// Writes every tile of the table to DestinationFolder/time/zoom/column/row.png. For
        /// example, a tile with time t1, zoom 3, column 4 and row 5 is written to t1/3/4/5.png
        /// under the folder, and a file that already exists is left untouched.
        /// </summary>
        public static void ExportToDirectory(string SQLiteFilename, string RasterTableName, string DestinationFolder)
        {
            RasterTableName = FormatTablename(RasterTableName);

            if (!System.IO.File.Exists(SQLiteFilename)) throw new Exception(SQLiteFilename + " does not exist.");

            //format destination folder
            if (DestinationFolder.Last() != '\\' && DestinationFolder.Last() != '/')
            {
                // A trailing separator is added so the plain string concatenation below starts a
                // new path segment.
                DestinationFolder += System.IO.Path.DirectorySeparatorChar;
            }

            if (!System.IO.Directory.Exists(DestinationFolder))
            {
                System.IO.Directory.CreateDirectory(DestinationFolder);
            }

            // The folder is resolved to a full path so it can be compared with each resolved tile
            // path.
            string fullDestinationFolder = System.IO.Path.GetFullPath(DestinationFolder);

            var connectionString = "Data Source=" + SQLiteFilename;
            using (var connection = new SQLiteConnection(connectionString))
            {
                connection.Open();
                using (var tr = connection.BeginTransaction())
                {
                    SQLiteCommand com = new SQLiteCommand("select * from " + RasterTableName, connection);
                    SQLiteDataReader reader = com.ExecuteReader();
                    while (reader.Read())
                    {
                        //Zoom level/Column/Row 
                        int row = (int)reader[TileRowName];
                        int col = (int)reader[TileColumnName];
                        int zoom = (int)reader[ZoomColumnName];
                        string time = (string)reader[TimeColumnName];
                        byte[] data = (byte[])reader[DataColumnName];

                        string rasterDestinationFilename = DestinationFolder + time + System.IO.Path.DirectorySeparatorChar + zoom.ToString() + System.IO.Path.DirectorySeparatorChar + col.ToString() + System.IO.Path.DirectorySeparatorChar + row.ToString() + ".png";
                        rasterDestinationFilename = System.IO.Path.GetFullPath(rasterDestinationFilename);
                        // Throws if the full tile path, after segments such as ".." in the time
                        // value are resolved, does not begin with the destination folder.
                        if (!rasterDestinationFilename.StartsWith(fullDestinationFolder, StringComparison.Ordinal))
                        {
                            throw new Exception(rasterDestinationFilename + " is outside of " + fullDestinationFolder + ".");
                        }
                        if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(rasterDestinationFilename)))
                        {
                            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(rasterDestinationFilename));
                        }

                        if (!System.IO.File.Exists(rasterDestinationFilename)) System.IO.File.WriteAllBytes(rasterDestinationFilename, data);
                    }
                    reader.Close();
                    com.Dispose();

                    tr.Commit();
                }
            }
        }
        #endregion

        #region Helper Functions
        /// <summary>
        /// Holds a table's highest zoom and its bounds in degrees. The centers start as NaN and are
        /// only computed in Dispose.
        /// </summary>
        private class MetadataInfo
        {
            public string Name;
            public int MaxZoom;
            public float CenterX;
            public float CenterY;
            public float CenterZ;
            public float Bottom;
            public float Top;
            public float Left;
            public float Right;

            public MetadataInfo(string tableName)
            {
                Name = tableName;
                MaxZoom = 1;
                CenterX = float.NaN;
                CenterY = float.NaN;
                CenterZ = float.NaN;
                ResetBounds();
            }
            /// <summary>
            /// Uses inverted extremes, with minimum sides at float.MaxValue and maximum sides at
            /// float.MinValue, so the first Math.Min or Math.Max against a real tile takes that
            /// tile's value.
            /// </summary>
            public void ResetBounds()
            {
                Bottom = float.MaxValue;
                Top = float.MinValue;
                Left = float.MaxValue;
                Right = float.MinValue;
            }
        }
        /// <summary>
        /// One buffered tile for StreamWriteTile; it keeps the caller's byte array reference rather
        /// than a copy.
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
                TableName = tableName;
                Time = time;
                Zoom = zoom;
                TileX = tileX;
                TileY = tileY;
                ImageBytes = imageBytes;
            }
        }
        #endregion
    }
}
