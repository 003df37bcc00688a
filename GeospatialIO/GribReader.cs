/*
 * Reads weather grid files in two ways: CreateRasterSummaries hands a file list to GDALAssist and
 * returns its summaries, while TestGrib loads one file and walks its GRIB edition 2 sections
 * directly. ValidateHeader drives the walk, passing a span to each section parser and using
 * PeekSectionHeader to find the next section's length and number before slicing past it. The
 * parsers read fields at fixed byte offsets from their section start and mostly discard them, so
 * the walk checks structure rather than extracting data.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.IO;
using System.Security.AccessControl;
using Utility.Progress;

namespace Geospatial.IO
{
	public partial class GribReader
	{
		//https://www.cpc.ncep.noaa.gov/products/wesley/seasonal_grib.html
		public static List<GDALAssist.GdalRasterSummary> CreateRasterSummaries(string keyFrame, List<string> files)
		{
			using var gribs = GDALAssist.GdalRasterCollection.Open(files);
			GDALAssist.GDALRaster.FindMatchingFiles(keyFrame, files, out var matchingFiles, gribs);
			// Summaries are parsed from the whole opened collection, not from the matching-file
			// list.
			var summaries = GDALAssist.GdalRasterSummary.ParseCollection(gribs);
			return summaries;
		}

		public static void TestGrib(string fn)
		{
			var raw = File.ReadAllBytes(fn);
			// The whole file is read into memory once, and the walk works on slices of that single
			// array, so no bytes are copied.
			var span = raw.AsSpan();
			ValidateHeader(span);
		}

		/// <summary>
		/// Returns false only when section 0 or 1 fails its checks or section 1 is not next.
		/// Sections 2 to 7 are each optional, and a missing one is skipped because the peeked
		/// number fails that if. Sections must be in ascending order: if section 4 followed section
		/// 6, the walk would stop after 6 and still return true.
		/// </summary>
		static bool ValidateHeader(Span<byte> bytes)
		{
			if (ParseSection0(bytes, out long expectedFileLen) == false)
				return false;
			// Section 0 has a fixed 16-byte size with no section length field, so the skip is a
			// constant.
			bytes = bytes.Slice(16);

			PeekSectionHeader(bytes, out int sectionLength, out int sectionNum);

			if (sectionNum != 1)
				return false;
			if (ParseSection1(bytes, out var refTime) == false)
				return false;

			// sectionLength is 21 here, since ParseSection1 reads the same length field and
			// rejects anything else.
			bytes = bytes.Slice(sectionLength);
			PeekSectionHeader(bytes, out sectionLength, out sectionNum);


			// Each optional block parses, slices past and peeks again, so the next if sees the
			// following section's number.
			if (sectionNum == 2)
			{
				ParseSection2(bytes);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}

			if (sectionNum == 3)
			{
				ParseSection3(bytes);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}

			if (sectionNum == 4)
			{
				ParseSection4(bytes);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}

			if (sectionNum == 5)
			{
				ParseSection5(bytes, out var srSepc);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}

			if (sectionNum == 6)
			{
				ParseSection6(bytes);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}

			if (sectionNum == 7)
			{
				ParseSection7(bytes);
				bytes = bytes.Slice(sectionLength);
				PeekSectionHeader(bytes, out sectionLength, out sectionNum);
			}	

			return true;
		}

		static bool ParseSection0(Span<byte> bytes, out long expectedFileLen)
		{
			// Left at zero on every early false return.
			expectedFileLen = 0;

			if (bytes[0] != 0x47) // G
				return false;
			if (bytes[1] != 0x52) // R
				return false;
			if (bytes[2] != 0x49) // I
				return false;
			if (bytes[3] != 0x42) // B
				return false;

			// Bytes 4 and 5 must both be zero; byte 6 is read into ver without any check.
			if (bytes[4] != 0x00)
				return false;
			if (bytes[5] != 0x00)
				return false;
			var ver = bytes[6];
			// Only edition 2 passes; the 8-byte total length follows at offset 8.
			if (bytes[7] != 0x02)
				return false;
			expectedFileLen = GetLong(bytes.Slice(8));
			return true;
		}

		static bool ParseSection1(Span<byte> bytes, out DateTime refTime)
		{
			refTime = DateTime.MinValue;
			// Offset 0 holds the section length and offset 4 the section number, so fields start
			// at 5.
			var len = GetInt(bytes);

			if (len != 21)
				return false;

			var originatingCenter = GetShort(bytes.Slice(5));
			var subCenter = GetShort(bytes.Slice(7));
			var masterTable = bytes[9];
			var localTable = bytes[10];
			var refTm = bytes[11];

			// Two-byte year at 12, then one byte each for month, day, hour, minute and second at
			// 14 to 18.
			var year = (int)GetShort(bytes.Slice(12));

			var month = bytes[14];
			var day = bytes[15];
			var hour = bytes[16];
			var minute = bytes[17];
			var sec = bytes[18];
			// DateTime throws ArgumentOutOfRangeException rather than this method returning false
			// when a field is out of range, such as month 0 or day 31 in April.
			refTime = new DateTime(year, month, day, hour, minute, sec);
			return true;

		}

		static bool ParseSection2(Span<byte> bytes)
		{
			return true;
		}

		static bool ParseSection3(Span<byte> bytes)
		{
			// Source byte at 5, a 4-byte point count at 6, bytes at 10 and 11, then a 2-byte value
			// at 12; all are discarded.
			var gridDefSrc = bytes[5];
			var ptCnt = GetInt(bytes.Slice(6));
			var listNum = bytes[10];
			var lon = bytes[11];
			var defTable = GetShort(bytes.Slice(12));
			//there are many more items, but too complex and our files shouldn't use these.
			return true;
		}

		static bool ParseSection4(Span<byte> bytes)
		{
			return true;
		}

		static bool ParseSection5(Span<byte> bytes, out short table5Value)
		{
			// Offsets 5 to 8 are skipped; the value at 9 is returned, and its specific fields
			// start at 11.
			table5Value = GetShort(bytes.Slice(9));
			var slice = bytes.Slice(11);

			if (table5Value == 41)
			{
				var refVal = GetFloat(slice);
				var b = GetShort(slice.Slice(4));
				var d = GetShort(slice.Slice(6));
				var origntype = slice[8];
				var compMethod = slice[9];
				var bitsPerPacket = slice[10];
			}

			


			return true;
		}

		/// <summary>
		/// Each suffix records a template number, but members take default values 0 to 13 in order,
		/// so (GribTable5CompressionSpec)41 is not GridPointDataPNG_41, whose value is 6.
		/// </summary>
		public enum GribTable5CompressionSpec
		{
			GridPointDataSimplePacking_0,
			MatrixValueAtGridPointSimplePacking_1,
			GridPointDataComplexPacking_2,
			GridPointDataComplexPackingAndSpatialDifferencing_3,
			GridPointDataIEEEFPData_4,
			GridPointDataJPEG2000_40,
			GridPointDataPNG_41,
			GridPointDataCCSDSLossless_42,
			SpectralDataSimplePacking_50,
			SpectralDataComplexPacking_51,
			SpectralDataLimitedAreaComplexPacking_53,
			GridPointDataSimplePackingLogPreprocessing_61,
			RunLengthPackingLevelValues_200,
			Missing_65535,
		}


		static bool ParseSection6(Span<byte> bytes)
		{
			//bitmap!
			return true;
		}

		static bool ParseSection7(Span<byte> bytes)
		{
			//has our grid point data is section 7
			return true;
		}

		/// <summary>
		/// Reads without advancing the span; the caller slices by sectionLength. The 4-byte end
		/// section "7777" has no number byte and is reported as section 8.
		/// </summary>
		static void PeekSectionHeader(Span<byte> bytes, out int sectionLength, out int sectionNum)
		{
			sectionLength = GetInt(bytes);
			sectionNum = bytes.Length > 4 ? bytes[4] : 8;
		}
	}
}
