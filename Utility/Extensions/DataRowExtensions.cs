/*
 * Reads a cell by row index and column name and converts it to the requested type, returning a
 * default when the cell is empty. Write stores by column index and turns a null value into DBNull.
 */
using System.Data;
using System.Globalization;

namespace Utility.Extensions;

/// <summary>
/// Typed reads and writes of table cells. A null or DBNull cell reads as the default.
/// </summary>
public static class DataRowExtensions
{
	/// <summary>
	/// The NaN default lets callers tell an empty cell from a stored zero.
	/// </summary>
	public static float GetSingle(this DataTable table, int row, string column, float defaultValue = float.NaN)
		=> table.Rows[row].GetValue(column, defaultValue);

	public static double GetDouble(this DataTable table, int row, string column, double defaultValue = double.NaN)
		=> table.Rows[row].GetValue(column, defaultValue);

	public static int GetInteger(this DataTable table, int row, string column, int defaultValue = 0)
		=> table.Rows[row].GetValue(column, defaultValue);

	public static bool GetBoolean(this DataTable table, int row, string column, bool defaultValue = false)
		=> table.Rows[row].GetValue(column, defaultValue);

	public static string GetString(this DataTable table, int row, string column, string defaultValue = "")
		=> table.Rows[row].GetValue(column, defaultValue);

	public static T GetValue<T>(this DataRow row, string column, T defaultValue = default)
	{
		var value = row[column];
		if (value is null || value is DBNull)
		{
			return defaultValue;
		}
		if (value is T t)
		{
			return t;
		}
		// Values of any other type are converted with the invariant culture, so the string "2.5"
		// read as a double gives 2.5 whatever the current culture.
		return (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
	}

	public static void Write<T>(this DataTable table, int row, int column, T value)
		=> table.Rows[row][column] = (object)value ?? DBNull.Value;
}
