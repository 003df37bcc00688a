/*
 * Opens a SQLite database file when constructed and keeps that one connection open for the
 * object's life. Derived stores use the protected helpers to build tables and indexes and to read
 * and write a name/value metadata table. Each database helper runs its statement inside its own
 * transaction and commits it, so every call is complete when it returns and calls are not grouped.
 * Table, index and column names are joined into the SQL text, while metadata names and values are
 * passed as parameters. The static helpers take a connection argument instead of using the
 * instance's connection.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;

namespace Geospatial.IO.TileMapService
{
    /// <summary>
    /// Base for tile stores: owns an open SQLite connection until Dispose and keeps name/value
    /// metadata in one table.
    /// </summary>
    public abstract class SQLiteTiledRegion: IDisposable
    {
        /// <summary>
        /// Shared by every derived store; rows are looked up by the name column, and both columns
        /// hold text.
        /// </summary>
        public static readonly string MetadataTable = "metadata";

        /// <summary>
        /// Opened in the constructor and closed only by Dispose; derived classes run their own
        /// commands on it directly.
        /// </summary>
        protected SQLiteConnection _con;

        public SQLiteTiledRegion(string filename)
        {
            string connString = "Data Source=" + filename;
            _con = new SQLiteConnection(connString);
            // Opening here means a bad path throws from the constructor. With the provider's
            // default settings, a missing file is created rather than reported.
            _con.Open();
        }
        /// <summary>
        /// Insert or replace keyed on name depends on the unique index that the derived constructor
        /// creates; a null name or value is stored as "".
        /// </summary>
        protected void WriteMetadata(string name, string value)
        {
            using (var tr = _con.BeginTransaction())
            {
                string tmp = "INSERT OR REPLACE INTO " + MetadataTable + " (name, value) values (@name, @value)";
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.Parameters.AddWithValue("@name", name ?? "");
                    com.Parameters.AddWithValue("@value", value ?? "");
                    com.ExecuteNonQuery();
                }
                // Commit is reached only if the insert succeeds; otherwise the using block
                // disposes the uncommitted transaction and it rolls back.
                tr.Commit();
            }
        }
        protected void DeleteMetadata(string name)
        {
            using (var tr = _con.BeginTransaction())
            {
                // The match ignores case, unlike SearchMetadata, so keys that differ only in case
                // are all deleted.
                string tmp = "DELETE FROM " + MetadataTable + " WHERE NAME = @name COLLATE NOCASE";
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.Parameters.AddWithValue("@name", name ?? "");
                    com.ExecuteNonQuery();

                }
                tr.Commit();
            }
        }

        protected void CreateMetadataTableIfDNE()
        {
            using (var tr = _con.BeginTransaction())
            {
                //create table
                string tmp = "CREATE TABLE IF NOT EXISTS " + MetadataTable + " (name TEXT, value TEXT)";
                // The table has no primary key; names are unique only because of the separate
                // unique index.
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.ExecuteNonQuery();

                }
                tr.Commit();
            }
        }
        protected void CreateUniqueIDXIfDNE(string IDXName, string TableName, params string[] IndexedColumns)
        {
            using (var tr = _con.BeginTransaction())
            {
                // Table and column names are concatenated into the SQL, so they must be valid
                // identifiers.
                string tmp = "CREATE UNIQUE INDEX IF NOT EXISTS " + IDXName + " ON " + TableName + " " + FormatSQLiteIndexList(IndexedColumns);
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.ExecuteNonQuery();
                }
                tr.Commit();
            }
        }
        protected void CreateIDX(string IDXName, string TableName, params string[] IndexedColumns)
        {
            using (var tr = _con.BeginTransaction())
            {
                // Unlike CreateUniqueIDXIfDNE, this index allows duplicate keys, so INSERT OR
                // REPLACE does not replace rows through it.
                string tmp = "CREATE INDEX IF NOT EXISTS " + IDXName + " ON " + TableName + " " + FormatSQLiteIndexList(IndexedColumns);
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.ExecuteNonQuery();
                }
                tr.Commit();
            }
        }
        /// <summary>
        /// For example, {"a","b"} becomes "(a, b)"; an empty array gives "()".
        /// </summary>
        private string FormatSQLiteIndexList(string[] Names)
        {
            string tmp = "(";
            // With one name, such as {"name"}, the separator check skips the only element and the
            // result is "(name)".
            for (int n = 0; n < Names.Length; n++)
            {
                tmp += Names[n];
                if (n != Names.Length - 1)
                {
                    tmp += ", ";
                }
            }
            tmp += ")";
            return tmp;
        }

        private void DropView(string viewName)
        {
            using (var tr = _con.BeginTransaction())
            {
                // IF EXISTS makes dropping a view that does not exist a no-op rather than an
                // error.
                string tmp = "DROP VIEW IF EXISTS " + viewName;
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.ExecuteNonQuery();

                }
                tr.Commit();
            }
        }
        protected static void DropTable(SQLiteConnection con, string tableName)
        {
            using (var tr = con.BeginTransaction())
            {
                // In SQLite, dropping a table also drops its indexes, so the unique index built by
                // CreateUniqueIDXIfDNE goes with it.
                string tmp = "DROP TABLE IF EXISTS " + tableName;
                using (var com = new SQLiteCommand(tmp, con))
                {
                    com.ExecuteNonQuery();
                }
                tr.Commit();
            }
        }
        /// <summary>
        /// Returns the value for an exact name match; a missing name leaves the reader without a
        /// row.
        /// </summary>
        protected string SearchMetadata(string name)
        {
            // The value stays "" when no row matches. Because WriteMetadata stores null as "", a
            // missing key and an empty stored value return the same result.
            string value = "";
            using (var tr = _con.BeginTransaction())
            {
                // Plain = uses the column's default binary collation, so this lookup is
                // case-sensitive.
                string tmp = "select value from " + MetadataTable + " where name = @name";
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    com.Parameters.AddWithValue("@name", name ?? "");
                    using (SQLiteDataReader reader = com.ExecuteReader())
                    {
                        bool n = reader.Read();
                        // The cast expects text, which is what WriteMetadata always stores.
                        if (n) value = (string)reader["value"];
                    }
                }
                tr.Commit();
            }
            return value;
        }

        /// <summary>
        /// Dictionary.Add throws if two rows share a name, which the unique index on name prevents.
        /// </summary>
        protected Dictionary<string, string> GetAllMetadata()
        {
            Dictionary<string, string> retVal = new Dictionary<string, string>();
            using (var tr = _con.BeginTransaction())
            {
                string tmp = "select * from " + MetadataTable;
                using (var com = new SQLiteCommand(tmp, _con))
                {
                    using (var reader = com.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // The dictionary uses the default case-sensitive comparer, so names
                            // that differ only in case become separate entries.
                            retVal.Add((string)reader["name"], (string)reader["value"]);
                        }
                    }
                }
                tr.Commit();
            }
            return retVal;
        }
        /// <summary>
        /// Includes the metadata table itself, which the callers filter out.
        /// </summary>
        public List<string> GetAllTables()
        {
            List<string> retVal = new List<string>();
            using (var tr = _con.BeginTransaction())
            {
                // Filtering on type='table' leaves out views and indexes, so the tiles view
                // created by derived stores is not listed.
                using (var com = new SQLiteCommand("SELECT name FROM sqlite_master WHERE type='table'", _con))
                {
                    using (var reader = com.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            retVal.Add((string)reader["name"]);
                        }
                    }
                }
                tr.Commit();
            }
            return retVal;
        }
        /// <summary>
        /// With an empty table, max returns NULL.
        /// </summary>
        private static int GetMax(SQLiteConnection con, string tableName, string columnName, string whereClause)
        {
            int retVal = 0;
            using (var tr = con.BeginTransaction())
            {
                string tmp = "select max (" + columnName + ") from " + tableName;
                // whereClause is raw SQL appended as it is. For example, "zoom_level = 5" gives
                // "select max (col) from t where zoom_level = 5".
                if (!string.IsNullOrWhiteSpace(whereClause)) tmp += " where " + whereClause;

                using (var com = new SQLiteCommand(tmp, con))
                {
                    using (SQLiteDataReader reader = com.ExecuteReader())//get extents
                    {
                        bool n = reader.Read();
                        // Convert.ToInt32 turns the provider's 64-bit integer into int. For stored
                        // values 3 and 7, max returns 7.
                        if (n) retVal = Convert.ToInt32(reader[0]);
                    }
                }
                tr.Commit();
            }
            return retVal;
        }
        private static int GetMin(SQLiteConnection con, string tableName, string columnName, string whereClause)
        {
            int retVal = 0;
            using (var tr = con.BeginTransaction())
            {
                string tmp = "select min (" + columnName + ") from " + tableName;
                // This mirrors GetMax, except that it applies min; for stored values 3 and 7 it
                // returns 3.
                if (!string.IsNullOrWhiteSpace(whereClause)) tmp += " where " + whereClause;

                using (var com = new SQLiteCommand(tmp, con))
                {
                    using (SQLiteDataReader reader = com.ExecuteReader())//get extents
                    {
                        bool n = reader.Read();
                        if (n) retVal = Convert.ToInt32(reader[0]);
                    }
                }
                tr.Commit();
            }
            return retVal;
        }
        /// <summary>
        /// Only spaces are replaced; other characters pass through into SQL text.
        /// </summary>
        protected static string FormatTablename(string TableName)
        {
            // For example, "My Plan" becomes "My_Plan", which ExportToDirectory then uses as the
            // table name.
            return TableName.Replace(' ', '_');
        }
        public virtual void Dispose()
        {
            // This only closes the connection. An override must finish its own writes before
            // calling it, because every later helper call needs the open connection.
            _con.Close();
        }
    }
}
