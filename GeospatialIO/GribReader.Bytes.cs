/*
 * Decodes a fixed-width number from the first bytes of a span for the rest of the reader; a span
 * too short for the value throws.
 */
using System;
using System.Buffers.Binary;

namespace Geospatial.IO
{
	public partial class GribReader
	{
		// GRIB2 stores its numbers big-endian.
		static long GetLong(Span<byte> bytes) => BinaryPrimitives.ReadInt64BigEndian(bytes);

		static int GetInt(Span<byte> bytes) => BinaryPrimitives.ReadInt32BigEndian(bytes);

		static short GetShort(Span<byte> bytes) => BinaryPrimitives.ReadInt16BigEndian(bytes);

		/// <summary>
		/// Reads the first four bytes as an IEEE single-precision value.
		/// </summary>
		static float GetFloat(Span<byte> bytes) => BinaryPrimitives.ReadSingleBigEndian(bytes);
	}
}
