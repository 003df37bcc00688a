/*
 * Wraps one SQLite connection, opened in the constructor and closed by Dispose, and gives derived
 * tile stores helpers for a name/value metadata table, for indexes and for dropping views and
 * tables. Each helper runs its one statement inside its own transaction and commits before
 * returning, so every call is applied on its own. Metadata names and values are passed as SQL
 * parameters, while table, index, view and column names are joined straight into the SQL text.
 * Derived classes must create the metadata table before reading or writing it.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;

namespace Geospatial.GDALAssist.TileMapService
{
    
    /// <summary>
    /// Derived classes hold the tile tables themselves and build them with these protected helpers
    /// over the shared connection.
    /// </summary>
    public abstract class SQLiteTiledRegion : MercatorTiledRegion, IDisposable
    {
        /// <summary>
        /// Name of the table that every metadata helper below reads and writes.
        /// </summary>
        public static readonly string MetadataTable = "metadata";

        /// <summary>
        /// Opened by the constructor and closed by Dispose; every instance helper, and any derived
        /// class, runs its commands on it.
        /// </summary>
        protected SQLiteConnection _con;

        public SQLiteTiledRegion(string SQLiteFilename)
        {
            string connectionString = "Data Source=" + SQLiteFilename;
            _con = new SQLiteConnection(connectionString);
            _con.Open();
        }
        protected void WriteMetadata(string Name, string Value)
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                // Replacement happens only when a unique index or constraint on name exists; over
                // the bare table made by CreateMetadataTableIfDNE, each call adds another row.
                using (SQLiteCommand cmd = new SQLiteCommand("INSERT OR REPLACE INTO " + MetadataTable + " (name, value) values (@name, @value)", _con))
                {
                    cmd.Parameters.AddWithValue("@name", Name);
                    cmd.Parameters.AddWithValue("@value", Value);
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }
        protected void DeleteMetadata(string name)
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                // NOCASE makes the match ignore ASCII case, so deleting "Title" also removes a row
                // named "title".
                using (SQLiteCommand cmd = new SQLiteCommand("DELETE FROM " + MetadataTable + " WHERE NAME = @name COLLATE NOCASE", _con))
                {
                    cmd.Parameters.AddWithValue("@name", name);
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// The table has two TEXT columns and no key; IF NOT EXISTS makes repeated calls harmless.
        /// </summary>
        protected void CreateMetadataTableIfDNE()
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand("CREATE TABLE IF NOT EXISTS " + MetadataTable + " (name TEXT, value TEXT)", _con))
                {
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }
        /// <summary>
        /// IF NOT EXISTS checks only the index name, so an existing index of that name over other
        /// columns is kept. Creation fails if existing rows already repeat the indexed column
        /// values.
        /// </summary>
        protected void CreateUniqueIDXIfDNE(string IDXName, string TableName, params string[] IndexedColumns)
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand("CREATE UNIQUE INDEX IF NOT EXISTS " + IDXName + " ON " + TableName + " " + FormatSQLiteIndexList(IndexedColumns), _con))
                {
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }
        /// <summary>
        /// Same as CreateUniqueIDXIfDNE but allows repeated values, so it cannot fail on existing
        /// data.
        /// </summary>
        protected void CreateIDX(string IDXName, string TableName, params string[] IndexedColumns)
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand("CREATE INDEX IF NOT EXISTS " + IDXName + " ON " + TableName + " " + FormatSQLiteIndexList(IndexedColumns), _con))
                {
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }
        /// <summary>
        /// Joins the names with commas inside parentheses, e.g. ["zoom", "col", "row"] gives
        /// "(zoom, col, row)". An empty array gives "()", which SQLite rejects.
        /// </summary>
        private string FormatSQLiteIndexList(string[] Names)
        {
            string ret = "(";
            for (int i = 0; i < Names.Length; i++)
            {
                ret += Names[i];
                if(i != Names.Length - 1)
                    ret += ", ";
            }
            ret += ")";
            return ret;
        }

        /// <summary>
        /// The view name is inserted into the SQL as given; a missing view is not an error.
        /// </summary>
        private void DropView(string viewName)
        {
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand($"DROP VIEW IF EXISTS {viewName}", _con))
                {
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }
        /// <summary>
        /// Static and takes its own connection, so it can run on a connection other than _con.
        /// </summary>
        protected static void DropTable(SQLiteConnection con, string tableName)
        {
            using (SQLiteTransaction transaction = con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand($"DROP TABLE IF EXISTS {tableName}", con))
                {
                    cmd.ExecuteNonQuery();
                }
                transaction.Commit();
            }
        }

        /// <summary>
        /// Uses only the first matching row, and the match is case-sensitive, unlike
        /// DeleteMetadata. With no match Read returns false and reading "value" throws instead of
        /// returning the initial empty string; a NULL value fails the string cast.
        /// </summary>
        protected string SearchMetadata(string name)
        {
            string ret = "";
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand($"select value from {MetadataTable} where name = @name", _con))
                {
                    cmd.Parameters.AddWithValue("@name", name);
                    using (SQLiteDataReader rdr = cmd.ExecuteReader())
                    {
                        rdr.Read();
                        ret = (string)(rdr)["value"];
                    }
                }
                transaction.Commit();
            }
            return ret;
        }
        /// <summary>
        /// Dictionary.Add throws on a repeated name, so duplicate metadata rows, possible when no
        /// unique index exists, make this fail. A NULL name or value fails the cast.
        /// </summary>
        protected Dictionary<string, string> GetAllMetadata()
        {
            Dictionary<string, string> ret = new Dictionary<string, string>();
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand($"select * from {MetadataTable}", _con))
                {
                    using (SQLiteDataReader rdr = cmd.ExecuteReader())
                    {
                        while (rdr.Read())
                        {
                            ret.Add((string)(rdr)["name"], (string)(rdr)["value"]);
                        }
                    }
                }
                transaction.Commit();
            }
            return ret;
        }
        /// <summary>
        /// Reads sqlite_master, so the result lists ordinary tables, including the metadata table,
        /// but not views or indexes.
        /// </summary>
        public List<string> GetAllTables()
        {
            List<string> ret = new List<string>();
            using (SQLiteTransaction transaction = _con.BeginTransaction())
            {
                using (SQLiteCommand cmd = new SQLiteCommand($"SELECT name FROM sqlite_master WHERE type='table'", _con))
                {
                    using (SQLiteDataReader rdr = cmd.ExecuteReader())
                    {
                        while (rdr.Read())
                        {
                            ret.Add((string)(rdr)["name"]);
                        }
                    }
                }
                transaction.Commit();
            }
            return ret;
        }

        /// <summary>
        /// An aggregate query always returns one row, so Read succeeds. Over no matching rows that
        /// row holds NULL, and Convert.ToInt32 throws on DBNull, so an empty match throws rather
        /// than returning 0. Values beyond int range also throw.
        /// </summary>
        private static int GetMax(SQLiteConnection con, string tableName, string columnName, string whereClause)
        {
            int ret = 0;
            using (SQLiteTransaction transaction = con.BeginTransaction())
            {
                string sql = $"select max ({columnName}) from {tableName}";
                if(!string.IsNullOrWhiteSpace(whereClause))
                    sql += $" where {whereClause}";
                using (SQLiteCommand cmd = new SQLiteCommand(sql, con))
                {
                    using (SQLiteDataReader rdr = cmd.ExecuteReader())
                    {
                        if (rdr.Read())
                        {
                            ret = Convert.ToInt32(rdr[0]);
                        }
                    }
                }
                transaction.Commit();
            }
            return ret;
        }
        /// <summary>
        /// Mirrors GetMax with min; the same NULL and overflow cases apply.
        /// </summary>
        private static int GetMin(SQLiteConnection con, string tableName, string columnName, string whereClause)
        {
            int ret = 0;
            using (SQLiteTransaction transaction = con.BeginTransaction())
            {
                string sql = $"select min ({columnName}) from {tableName}";
                if (!string.IsNullOrWhiteSpace(whereClause))
                    sql += $" where {whereClause}";
                using (SQLiteCommand cmd = new SQLiteCommand(sql, con))
                {
                    using (SQLiteDataReader rdr = cmd.ExecuteReader())
                    {
                        if (rdr.Read())
                        {
                            ret = Convert.ToInt32(rdr[0]);
                        }
                    }
                }
                transaction.Commit();
            }
            return ret;
        }

        /// <summary>
        /// Replaces only spaces, e.g. "Land Use" becomes "Land_Use"; other characters pass through
        /// unchanged.
        /// </summary>
        protected static string FormatTablename(string TableName)
        {
            return TableName.Replace(' ', '_');
        }

        

        /// <summary>
        /// Overrides should call this base method so the shared connection is closed.
        /// </summary>
        public virtual void Dispose()
        {
            _con.Close();
        }

    }

}
