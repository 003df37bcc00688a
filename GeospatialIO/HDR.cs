/*
 * Reads and writes a plain-text grid header in which each line is a keyword followed by a value:
 * column and row counts, lower-left corner coordinates, cell size and a no-data marker. The
 * constructor scans every line, matches keywords by exact, case-sensitive prefix and parses the
 * rest of the line. Unknown lines are skipped, and a missing key leaves its property at zero. The
 * other corner properties are computed from the lower-left corner, the counts and the cell size.
 * MakeHDR writes the same keywords, so the constructor can read its output back.
 */
using Geospatial.Vectors;
using System;
using System.IO;

namespace Geospatial.IO
{
	public class HDR
	{
		/// <summary>
		/// These keywords are shared by the reader and MakeHDR. A match must have the same case, so
		/// a line starting "NCOLS" is ignored.
		/// </summary>
		private static readonly string ncols = "ncols";
		private static readonly string nrows = "nrows";
		private static readonly string cellsize = "cellsize";
		private static readonly string xllCorner = "xllcorner";
		private static readonly string yllCorner = "yllcorner";
		private static readonly string nodataval = "NODATA_value";

		public int NColumns { get; private set; }

		public int NRows { get; private set; }

		public double XLLCorner { get; private set; }

		public double XULCorner { get { return this.XLLCorner; } }

		/// <summary>
		/// The right edge is the left edge plus the grid width: XLLCorner 1000 with 200 columns and
		/// cell size 10 gives 1000 + 200 * 10 = 3000.
		/// </summary>
		public double XLRCorner { get { return this.XLLCorner + NColumns * CellSize; } }

		public double XURCorner { get { return this.XLRCorner; } }

		public double YLLCorner { get; private set; }

		/// <summary>
		/// The top edge is NRows cells above the lower-left corner: YLLCorner 500 with 100 rows and
		/// cell size 10 gives 1500.
		/// </summary>
		public double YULCorner { get { return this.YLLCorner + NRows * CellSize; } }

		public double YLRCorner { get { return this.YLLCorner; } }

		public double YURCorner { get { return this.YULCorner; } }

		public float CellSize { get; private set; }

		public float NoDataValue { get; private set; }

		internal HDR(string HDRFilename)
		{
			if (!File.Exists(HDRFilename))
				throw new Exception(HDRFilename + " not detected.");

			var lines = File.ReadAllLines(HDRFilename);
			foreach (var line in lines)
			{
				var newLine = line;
				// The length test keeps Substring from throwing on lines shorter than the keyword.
				// The value is the rest of the line, trimmed, and Convert throws on text that is
				// not a number.
				if (newLine.Length >= HDR.ncols.Length && newLine.Substring(0, HDR.ncols.Length) == HDR.ncols)
				{
					newLine = newLine.Substring(HDR.ncols.Length).Trim();
					this.NColumns = Convert.ToInt32(newLine);
					continue;
				}
				if (newLine.Length >= HDR.nrows.Length && newLine.Substring(0, HDR.nrows.Length) == HDR.nrows)
				{
					newLine = newLine.Substring(HDR.nrows.Length).Trim();
					this.NRows = Convert.ToInt32(newLine);
					continue;
				}
				if (newLine.Length >= HDR.nodataval.Length && newLine.Substring(0, HDR.nodataval.Length) == HDR.nodataval)
				{
					newLine = newLine.Substring(HDR.nodataval.Length).Trim();
					this.NoDataValue = Convert.ToSingle(newLine);
					continue;
				}
				if (newLine.Length >= HDR.xllCorner.Length && newLine.Substring(0, HDR.xllCorner.Length) == HDR.xllCorner)
				{
					newLine = newLine.Substring(HDR.xllCorner.Length).Trim();
					this.XLLCorner = Convert.ToDouble(newLine);
					continue;
				}
				if (newLine.Length >= HDR.yllCorner.Length && newLine.Substring(0, HDR.yllCorner.Length) == HDR.yllCorner)
				{
					newLine = newLine.Substring(HDR.yllCorner.Length).Trim();
					this.YLLCorner = Convert.ToDouble(newLine);
					continue;
				}
				if (newLine.Length >= HDR.cellsize.Length && newLine.Substring(0, HDR.cellsize.Length) == HDR.cellsize)
				{
					newLine = newLine.Substring(HDR.cellsize.Length).Trim();
					this.CellSize = Convert.ToSingle(newLine);
					continue;
				}
			}
		}

		public static void MakeHDR(Extent ext, double cellLen, int nCols, int nRows, string HDRName, float NoDataValue)
		{
			// Only ext.LowerLeft is taken from the extent. The counts written come from nCols and
			// nRows, not from the extent.
			File.Delete(HDRName);
			string str = ncols + " " + nCols.ToString() + "\n";
			str = str + nrows + " " + nRows.ToString() + "\n";
			str = str + xllCorner + " " + ext.LowerLeft.X.ToString() + "\n";
			str = str + yllCorner + " " + ext.LowerLeft.Y.ToString() + "\n";
			str = str + cellsize + " " + cellLen.ToString() + "\n";
			str = str + nodataval + " " + NoDataValue.ToString();
			File.WriteAllText(HDRName, str);
		}
	}
}
