/*
 * Converts between mesh and result files and in-memory data. A mesh text file is parsed into
 * points and triangles and turned into a Tin, fort.63/fort.64 text output is parsed into
 * per-timestep value arrays, and fort63.h5/fort64.h5 HDF5 results are written out as
 * fort.63/fort.64 text. The kind of result file is decided only by the filename stem. The Try
 * methods report problems through a ProgressReporter, using ProgressReporter.None() when none is
 * given, and return false instead of throwing; the text parsers also catch reading exceptions and
 * report their message.
 */
using Geospatial.Vectors;
using H5Assist;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;

namespace Geospatial.IO
{
	/// <summary>
	/// Class to handle reading and writing GARNEMEX-RAS data files for SMS
	/// </summary>
	public static class Sms
	{
		#region Name and HDF Field Names
		public const string WaterSurfaceFilename = "fort63.h5";
		public const string VelocityFilename = "fort64.h5";

		/// <summary>
		/// These are paths inside the HDF5 file. WriteTheStupidTextFile reads Times as one double
		/// per timestep and Values as floats indexed [timestep, point].
		/// </summary>
		private const string WaterSurfaceTimesDataset = "Datasets/Water Surface Elevation (63)/Times";
		private const string WaterSurfaceValuesDataset = "Datasets/Water Surface Elevation (63)/Values";
		private const string WaterSurfaceMaxDataset = "Datasets/Water Surface Elevation (63)/Maxs";
		private const string WaterSurfaceMinDataset = "Datasets/Water Surface Elevation (63)/Mins";

		private const string VelocityMagTimesDataset = "Datasets/Depth-averaged Velocity (64) mag/Times";
		private const string VelocityMagValuesDataset = "Datasets/Depth-averaged Velocity (64) mag/Values";
		private const string VelocityMagMaxDataset = "Datasets/Depth-averaged Velocity (64) mag/Maxs";
		private const string VelocityMagMinDataset = "Datasets/Depth-averaged Velocity (64) mag/Mins";

		/// <summary>
		/// For the velocity file, Values is read as [timestep, point, component], and components 0
		/// and 1 are written side by side.
		/// </summary>
		private const string VelocityTimesDataset = "Datasets/Depth-averaged Velocity (64)/Times";
		private const string VelocityValuesDataset = "Datasets/Depth-averaged Velocity (64)/Values";
		private const string VelocityMaxDataset = "Datasets/Depth-averaged Velocity (64)/Maxs";
		private const string VelocityMinDataset = "Datasets/Depth-averaged Velocity (64)/Mins";
		#endregion

		#region Mesh Definition Functions

		public static bool TryImportSMSMeshDefinition(string filename, out string meshName, out Tin tin, ProgressReporter reporter = null)
		{
			if (reporter == null)
			{
				reporter = ProgressReporter.None();
			}

			meshName = ""; tin = null;

			if (!File.Exists(filename))
			{
				reporter.ReportError("Source file " + filename.InSingleQuotes() + " does not exist.");
				return false;
			}
			var flines = File.ReadAllLines(filename);
			// Six lines is the minimum checked here; the declared counts are checked against the
			// line count once they are parsed.
			if (flines.Length < 6)
			{
				reporter.ReportError("Malformed SMS Grid File");
				return false;
			}

			#region Header Block
			meshName = flines[0];
			reporter.ReportMessage("Mesh Name: " + meshName, MessageType.Info);

			var split = flines[1].Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
			if (split.Length != 2)
			{
				reporter.ReportError("Malformed SMS Grid File");
				return false;
			}
			int numTri;
			if (!int.TryParse(split[0], out numTri))
			{
				reporter.ReportError("Malformed SMS Grid File");
				return false;
			}

			int numPt;
			if (!int.TryParse(split[1], out numPt))
			{
				reporter.ReportError("Malformed SMS Grid File");
				return false;
			}

			// The declared counts must fit in the file, and any lines after the triangles are
			// ignored. For example, 10 triangles and 8 points need at least 20 lines.
			if (flines.Length < 2 + numPt + numTri)
			{
				reporter.ReportError("Malformed SMS Grid File");
				return false;
			}

			reporter.ReportMessage("Points: " + numPt, MessageType.Info);
			reporter.ReportMessage("Triangles: " + numTri, MessageType.Info);
			#endregion

			#region Node Block
			var points = new PointCollection(hasZ: true);
			for (int ii = 2; ii < 2 + numPt; ii++)
			{
				if (ii % 100 == 0) reporter.ReportProgress((int)(45.0 * ii / numPt));

				split = flines[ii].Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
				if (split.Length != 4)
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				float xx;
				if (!float.TryParse(split[1], out xx))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				float yy;
				if (!float.TryParse(split[2], out yy))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				float zz;
				if (!float.TryParse(split[3], out zz))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				points.Add(xx, yy, zz);
			}
			#endregion

			#region Connectivity Block
			var indices = new List<TriangleDefinition>();
			for (int ii = 2 + numPt; ii < 2 + numPt + numTri; ii++)
			{
				if (ii % 100 == 0) reporter.ReportProgress((int)(45 + 45.0 * (ii - numPt) / numTri));

				split = flines[ii].Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
				if (split.Length != 5)
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				int aa;
				if (!int.TryParse(split[2], out aa))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				int bb;
				if (!int.TryParse(split[3], out bb))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				int cc;
				if (!int.TryParse(split[4], out cc))
				{
					reporter.ReportError("Malformed SMS Grid File");
					return false;
				}

				// Shifts to the 0-based indices of the points collection, so a file value of 1
				// names the first point read. The first two fields of the line are not read.
				indices.Add(new TriangleDefinition(aa - 1, bb - 1, cc - 1, -1, -1, -1));
			}
			#endregion

			tin = Tin.RebuildAdjacencyInformation(points, indices);
			reporter.ReportProgress(100);
			return true;
		}

		#endregion

		#region Fort 63/64 Text Import Functions
		/// <summary>
		/// Skips three lines and takes the fourth as a four-field header: timestep count, point
		/// count, an unread field and delta time. Each timestep is then one two-field line followed
		/// by exactly pointCount "id value" lines. Values land in values[timestep, point] by line
		/// order. Point ids are not read, the time is parsed but not stored, and delta time is
		/// parsed but not used.
		/// </summary>
		public static bool TryParseFort63TextFile(string filename, out double[,] values, ProgressReporter reporter = null)
		{
			if (reporter == null)
			{
				reporter = ProgressReporter.None();
			}

			values = null;

			if (!File.Exists(filename))
			{
				reporter.ReportError("Source file " + filename.InSingleQuotes() + " does not exist.");
				return false;
			}
			try
			{
				using (FileStream fs = File.OpenRead(filename))
				using (StreamReader sr = new StreamReader(fs))
				{
					string readLine = sr.ReadLine(); readLine.Trim();
					readLine = sr.ReadLine(); readLine.Trim();
					readLine = sr.ReadLine(); readLine.Trim();
					readLine = sr.ReadLine();

					string[] split = readLine.Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
					if (split.Length != 4)
					{
						reporter.ReportError("Unexpected text on line 5. Malformed fort.63/fort.64 File");
						return false;
					}

					int timestepCount;
					if (!int.TryParse(split[0], out timestepCount))
					{
						reporter.ReportError("Unexpected text on line 5, timestep count. Malformed fort.63/fort.64 File");
						return false;
					}

					int pointCount;
					if (!int.TryParse(split[1], out pointCount))
					{
						reporter.ReportError("Unexpected text on line 5, point count. Malformed fort.63/fort.64 File");
						return false;
					}

					double deltaT;
					if (!double.TryParse(split[3], out deltaT))
					{
						reporter.ReportError("Unexpected text on line 5, delta time. Malformed fort.63/fort.64 File");
						return false;
					}

					// The array is allocated before any data is read, so after a later failure
					// values is non-null and partly filled. Only the return value tells whether
					// the read succeeded.
					values = new double[timestepCount, pointCount];

					int currLine = 5;
					for (int ii = 0; ii < timestepCount; ii++)
					{
						// At end of file ReadLine returns null and Split throws. The catch below
						// turns that into a reported error and a false return.
						readLine = sr.ReadLine();
						split = readLine.Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
						if (split.Length != 2)
						{
							LineError(reporter, readLine, currLine);
							return false;
						}

						double timeStepValue;
						if (!double.TryParse(split[0], out timeStepValue))
						{
							LineError(reporter, readLine, currLine);
							return false;
						}
						currLine++;

						for (int jj = 0; jj < pointCount; jj++)
						{
							readLine = sr.ReadLine();
							split = readLine.Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
							if (split.Length != 2)
							{
								LineError(reporter, readLine, currLine);
								return false;
							}

							double vv;
							if (!double.TryParse(split[1], out vv))
							{
								LineError(reporter, readLine, currLine);
								return false;
							}

							values[ii, jj] = vv;
							currLine++;
						}
					}
				}
				return true;
			}
			catch (Exception e)
			{
				reporter.ReportError(e.Message);
				return false;
			}
		}

		/// <summary>
		/// A timestep header has two numeric fields (time and step, as WriteTheStupidTextFile writes
		/// it) or four; the first one is the time.
		/// </summary>
		private static bool MatchesTimestepHeader(string[] split, out double timestepValue)
		{
			if (split.Length != 2 && split.Length != 4)
			{
				timestepValue = -1;
				return false;
			}

			int tempInt;
			double tempDouble;
			// For example, the line "\t3600\t0" splits into "3600" and "0" and yields 3600. In a
			// four-field header, the third field must also be an integer and the fourth a number.
			if (!double.TryParse(split[0], out timestepValue) ||
				!int.TryParse(split[1], out tempInt) ||
				split.Length == 4 && (!int.TryParse(split[2], out tempInt) ||
				!double.TryParse(split[3], out tempDouble)))
			{
				timestepValue = -1;
				return false;
			}
			return true;
		}

		private static bool MatchesPointValueLine(string[] split, out int ptIdx, out double value)
		{
			if (split.Length != 2)
			{
				ptIdx = -1;
				value = -1;
				return false;
			}

			// Both fields must parse: "12 4.5" gives ptIdx 12 and value 4.5. A three-field line,
			// such as a velocity row, is rejected by the count check above.
			if (!int.TryParse(split[0], out ptIdx) || !double.TryParse(split[1], out value))
			{
				ptIdx = -1;
				value = -1;
				return false;
			}
			return true;
		}

		/// <summary>
		/// Needs at least five fields: timestep count, point count, delta, a number (the time step
		/// that WriteTheStupidTextFile writes) and an integer. Only the fifth is kept as nSets,
		/// which must be 1 or 2.
		/// </summary>
		private static bool MatchesGlobalHeader(string[] split, out int tsCount, out int ptCount)
		{
			if (split.Length < 5)
			{
				tsCount = -1;
				ptCount = -1;
				return false;
			}

			double delta;
			// For example, "\t\t24\t\t5000 1800 \t3600\t1" splits into 24, 5000, 1800, 3600 and 1.
			// That gives 24 timesteps, 5000 points and one value set.
			if (!int.TryParse(split[0], out tsCount) || !int.TryParse(split[1], out ptCount) || !double.TryParse(split[2], out delta))
			{
				tsCount = -1;
				ptCount = -1;
				return false;
			}

			int nSets;
			if (!double.TryParse(split[3], out delta) || !int.TryParse(split[4], out nSets))
			{
				tsCount = -1;
				ptCount = -1;
				return false;
			}

			if (nSets != 1 && nSets != 2)
			{
				return false;
			}

			return true;
		}

		/// <summary>
		/// Scans line by line and skips every line before the first global header. After it, each
		/// timestep header adds a new float array of pointCount zeros, and each "id value" line
		/// stores its value at index id - 1 of the newest array. Lines that match neither pattern,
		/// and point lines before the first timestep, are skipped. Reading stops at the end of the
		/// file or at the first empty line.
		/// </summary>
		public static bool TryParseFort63TextFile_V2(string filename, out List<float[]> values, ProgressReporter reporter = null)
		{
			if (reporter == null)
			{
				reporter = ProgressReporter.None();
			}

			if (!File.Exists(filename))
			{
				reporter.ReportError("Source file " + filename.InSingleQuotes() + " does not exist.");
				values = null;
				return false;
			}

			values = new List<float[]>();
			try
			{
				using (FileStream fs = File.OpenRead(filename))
				using (StreamReader sr = new StreamReader(fs))
				{
					int currTS = -1;
					bool foundGlobalHeader = false;
					int pointCount = 0;
					int tsCount = 0;
					// A two-field header looks like an "id value" line, so it is taken only once the
					// current timestep holds pointCount values.
					int tsLines = 0;

					var line = sr.ReadLine();
					while (!String.IsNullOrEmpty(line))
					{
						var split = line.Split(_whitespace, StringSplitOptions.RemoveEmptyEntries);
						if (!foundGlobalHeader)
						{
							if (MatchesGlobalHeader(split, out tsCount, out pointCount))
							{
								foundGlobalHeader = true;
							}
							line = sr.ReadLine();
							continue;
						}

						double timeStepValue;
						// Example with pointCount 3: after "1 5", the line "2 6" also parses as a
						// two-field header, but tsLines is 1, so it is stored as point 2. Once
						// three values are in, "7200 1" starts the next timestep.
						if (MatchesTimestepHeader(split, out timeStepValue) && (split.Length == 4 || currTS < 0 || tsLines == pointCount))
						{
							currTS++;
							tsLines = 0;
							// With tsCount 24, the tenth header (currTS 9) reports 100 * 9 / 24 =
							// 37.
							reporter.ReportProgress((int)(100f * currTS / tsCount));
							values.Add(new float[pointCount]);
						}

						else if (currTS >= 0)
						{
							int ptIdx;
							double value;
							if (MatchesPointValueLine(split, out ptIdx, out value))
							{
								// ptIdx is 1-based as written; an id of zero or past pointCount
								// throws, and the catch reports it.
								values[currTS][ptIdx - 1] = (float)value;
								tsLines++;
							}
						}

						line = sr.ReadLine();
					}
				}
				return true;
			}
			catch (Exception e)
			{
				reporter.ReportError(e.Message);
				return false;
			}
		}

		/// <summary>
		/// lineNum is zero-based, so the message shows it plus one.
		/// </summary>
		private static void LineError(ProgressReporter reporter, string line, int lineNum)
		{
			reporter.ReportError("Unexpected formatting on line " + (lineNum + 1) + ": " + line);
		}
		#endregion

		#region Convert Fort63 HDF5 to Text File
		/// <summary>
		/// Builds the whole text in memory. It writes a title line, then a global header of
		/// timestep count, point count, 1800, delta time and the number of values per point (1 or
		/// 2). For each timestep it writes a "time index" line followed by one line per point with
		/// its 1-based id and value or values. The result goes next to the source as fort.63 or
		/// fort.64, replacing any existing file. A name of neither kind opens the reader but writes
		/// nothing.
		/// </summary>
		public static void WriteTheStupidTextFile(string filename)
		{
			using (H5Reader rdr = new H5Reader(filename))
			{
				StringBuilder sb = new StringBuilder();

				string description = "";
				if (string.IsNullOrEmpty(description))
				{
					description = "GARNEMEX-RAS Mesh";
				}
				// The title is cut to 24 characters and right-aligned. "GARNEMEX-RAS Mesh" has 17
				// characters, so it gets 15 leading spaces in the 32-wide column.
				description = description.Substring(0, Math.Min(24, description.Length));

				sb.Append(description.PadLeft(32));
				sb.Append("GARNEMEX-RAS".PadLeft(24));
				sb.Append(description.PadLeft(24));
				sb.AppendLine();

				// Get Data
				if (IsWaterSurfaceFile(filename))
				{
					double[] times = null;
					rdr.ReadDataset(WaterSurfaceTimesDataset, ref times);

					// deltaT is taken from the first interval only, and is 0 for a single time.
					double deltaT = times.Length > 1 ? times[1] - times[0] : 0;

					float[,] vals = null;
					rdr.ReadDataset(WaterSurfaceValuesDataset, ref vals);

					// The point count is the second dimension of Values, and the trailing 1 marks
					// one value per point.
					sb.AppendLine("\t\t" + times.Length + "\t\t" + vals.GetLength(1) + " 1800 \t" + deltaT + "\t1");

					for (int ii = 0; ii < times.Length; ii++)
					{
						sb.AppendLine("\t" + times[ii] + "\t" + ii);
						for (int jj = 0; jj <= vals.GetLength(1) - 1; jj++)
						{
							sb.AppendLine("\t\t" + (jj + 1) + "\t" + vals[ii, jj]);
						}
					}

					// For a bare filename GetDirectoryName returns an empty string, so the file is
					// written to the current directory.
					string outDest = Path.Combine(Path.GetDirectoryName(filename), "fort.63");
					if (File.Exists(outDest))
					{
						File.Delete(outDest);
					}
					File.WriteAllText(outDest, sb.ToString());
				}
				else if (IsVelocityFile(filename))
				{
					double[] times = null;
					rdr.ReadDataset(VelocityTimesDataset, ref times);

					double deltaT = times.Length > 1 ? times[1] - times[0] : 0;

					float[,,] vals = null;
					rdr.ReadDataset(VelocityValuesDataset, ref vals);

					// This is the same header as the water-surface case but ends in 2, for the two
					// velocity components per point.
					sb.AppendLine("\t\t" + times.Count() + "\t\t" + vals.GetLength(1) + " 1800 \t" + deltaT + "\t2");

					for (int ii = 0; ii <= times.Length - 1; ii++)
					{
						sb.AppendLine("\t" + times[ii] + "\t" + ii);
						for (int jj = 0; jj < vals.GetLength(1); jj++)
						{
							sb.AppendLine("\t\t" + (jj + 1) + "\t" + vals[ii, jj, 0] + "\t" + vals[ii, jj, 1]);
						}
					}

					string outDest = Path.Combine(Path.GetDirectoryName(filename), "fort.64");

					if (File.Exists(outDest))
					{
						File.Delete(outDest);
					}
					File.WriteAllText(outDest, sb.ToString());
				}
			}
		}
		#endregion

		#region Bool checks for File Types
		public static string WaterSurfaceOrVelocityFile(string filename)
		{
			if (IsWaterSurfaceFile(filename))
			{
				return "Water Surface";
			}
			else if (IsVelocityFile(filename))
			{
				return "Velocity";
			}
			return "Unknown";
		}

		public static string WaterSurfaceOrVelocityFile(bool isWaterSurface)
		{
			if (isWaterSurface)
			{
				return "Water Surface";
			}
			else
			{
				return "Velocity";
			}
		}

		public static bool IsWaterSurfaceFile(string filename)
		{
			// Only the stem is compared, ignoring case and extension. "FORT63.h5" and "fort63.txt"
			// match, while "fort.63" has stem "fort" and does not.
			if (String.Equals(Path.GetFileNameWithoutExtension(filename), "fort63", StringComparison.InvariantCultureIgnoreCase))
			{
				return true;
			}
			return false;
		}

		public static bool IsVelocityFile(string filename)
		{
			if (String.Equals(Path.GetFileNameWithoutExtension(filename), "fort64", StringComparison.InvariantCultureIgnoreCase))
			{
				return true;
			}
			return false;
		}
		#endregion

		/// <summary>
		/// These separators are used with RemoveEmptyEntries, so any run of spaces and tabs acts as
		/// one separator.
		/// </summary>
		private static readonly string[] _whitespace = { " ", "\t" };
	}
}
