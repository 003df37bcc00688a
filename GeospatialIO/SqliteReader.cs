/*
 * Opens a SQLite connection to a file on construction and holds it until Dispose; Query executes a
 * statement and steps through every row without reading values.
 */
using System;
using System.Data.SQLite;

namespace Geospatial.IO
{
	public class SqliteReader : IDisposable
	{
		protected SQLiteConnection _conn;

		public SqliteReader(string filename)
		{
			var cstring = "Data Source=" + filename;
			_conn = new SQLiteConnection(cstring);
			_conn.Open();
		}

		public void Dispose()
		{
			_conn.Dispose();
		}

		public void Query(string query)
		{
			using (SQLiteCommand cmd = new SQLiteCommand(query, _conn))
			{
				using (var rdr = cmd.ExecuteReader())
				{
					while (rdr.Read())
					{
					};
				};
			};
		}
	}
}
