/*
 * Opens the PROJ database proj.db through SQLite and runs two lookups against it: alias names that
 * contain a substring, and named extents that contain a longitude/latitude point. The constructor
 * opens one connection that both query methods share and that Dispose releases. Both queries are
 * iterators, so the SQL runs and the command and reader stay open only while the caller enumerates
 * the results.
 */
using System;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using Geospatial.GDALAssist;
using System.IO;
using System.Data.SQLite;
using System.Security.Policy;
using Geospatial.Vectors;

namespace Geospatial.IO
{
    public class ProjDBReader : IDisposable
    {
        static readonly private ILogger _logger = Utility.Logging.LogHelper.GetLogger("ProjDBReader");
        /// <summary>
        /// This is built when the class is first used, so GDAL setup must be done before then, or
        /// the constructor's exception is raised during type initialization.
        /// </summary>
        public readonly static ProjDBReader Instance = new ProjDBReader();
        protected SQLiteConnection _conn;
        public ProjDBReader()
        {
            if (!GDALSetup.IsInitialized)
            {
                throw new Exception(
                    @"GDAL is not initialized.");
            }
            // PROJ_LIB names the folder that holds proj.db; if it is unset, Path.Combine receives
            // null and throws before the file check runs.
            var projDBPath = Path.Combine(Environment.GetEnvironmentVariable("PROJ_LIB"), "proj.db");
            if (!File.Exists(projDBPath))
            {
                throw new Exception("Could not find " + projDBPath);
            }
            var connectionString = "Data Source=" + projDBPath;
            _conn = new SQLiteConnection(connectionString);
            this._conn.Open();
        }

        public IEnumerable<AliasNameTableStruct> SearchProjectionBySubstring(string substr, int limit = -1)
        {
            string query = @"SELECT * FROM alias_name WHERE alt_name LIKE @substr";
            // A limit of zero or less, including the default of -1, leaves the query unbounded.
            if(limit > 0)
            {
                query += " LIMIT @limit";
            }
            using var command = new SQLiteCommand(query, _conn);
            // The substring is wrapped in % wildcards so any alias containing it matches; a % or _
            // inside the substring also acts as a wildcard.
            command.Parameters.AddWithValue("@substr", "%" + substr + "%");
            if (limit > 0)
            {
                command.Parameters.AddWithValue("@limit", limit);
            }
            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                AliasNameTableStruct aliasNameTableStruct = new AliasNameTableStruct();
                // Columns are read by position, so this relies on alias_name returning table name,
                // authority, code, alternate name and source in that order.
                aliasNameTableStruct.table_name = reader.GetString(0);
                aliasNameTableStruct.auth_name = reader.GetString(1);
                aliasNameTableStruct.code = reader.GetInt32(2);
                aliasNameTableStruct.alt_name = reader.GetString(3);
                aliasNameTableStruct.source = reader.GetString(4);
                yield return aliasNameTableStruct;
            }
        }

        public IEnumerable<AreaTableStruct> SearchProjectionByLocation(Point ptLatLon, int limit = -1)
        {
            // The strict comparisons keep only extents whose box contains the point inside its
            // edges, so a point exactly on a bound is not matched; Y is used as latitude and X as
            // longitude.
            string query = @"SELECT * FROM extent WHERE name NOT LIKE 'World%' AND south_lat < @southLat AND north_lat > @northLat AND west_lon < @westLon AND east_lon > @eastLon";
            if (limit > 0)
            {
                query += " LIMIT @limit";
            }
            using var command = new SQLiteCommand(query, _conn);
            command.Parameters.AddWithValue("@southLat", ptLatLon.Y);
            command.Parameters.AddWithValue("@northLat", ptLatLon.Y);
            command.Parameters.AddWithValue("@westLon", ptLatLon.X);
            command.Parameters.AddWithValue("@eastLon", ptLatLon.X);
            if (limit > 0)
            {
                command.Parameters.AddWithValue("@limit", limit);
            }
            using var reader = command.ExecuteReader();
            while (reader.Read())
            {
                AreaTableStruct areaTable = new AreaTableStruct();
                areaTable.AuthName = reader.GetString(0);
                try
                {
                    // Code is filled only when the column comes back as an integer; otherwise it
                    // keeps its default, and a read error is logged instead of ending the
                    // enumeration.
                    Type testType = reader.GetFieldType(1);
                    if (testType == typeof(long))
                    {
                        areaTable.Code = reader.GetInt32(1);
                    }
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Failed to get EPSG code from proj sql table.");
                }

                areaTable.Name = reader.GetString(2);
                areaTable.Description = reader.GetString(3);
                // The bounds are read as south, north, west, east and then passed to Extent in
                // west, east, south, north order.
                var southLat = reader.GetFloat(4);
                var northLat = reader.GetFloat(5);
                var westLon = reader.GetFloat(6);
                var eastLon = reader.GetFloat(7);
                areaTable.Extent = new Extent(westLon, eastLon, southLat, northLat);
                yield return areaTable;
            }
        }

        public void Dispose()
        {
            _conn.Dispose();
        }
    }
}
