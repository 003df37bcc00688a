using System.Numerics;

namespace Utility
{
	// The scalar paths and whole-array helpers of Buffers.
	public static partial class Buffers
	{
		public static void ArraySetAll<T>(this T[] a, T v) => a.AsSpan().Fill(v);

		private static bool ArrayCompare_AVX2<T>(Span<T> a, Span<T> b) where T : unmanaged, IEquatable<T>
			=> MemoryExtensions.SequenceEqual<T>(a, b);

		private static void ArrayMaxMin_Direct<T>(Span<T> buf, T noDataValue, out T max, out T min) where T : unmanaged, INumber<T>, IMinMaxValue<T>
		{
			max = T.MinValue;
			min = T.MaxValue;
			foreach (T v in buf)
			{
				if (v == noDataValue)
					continue;
				if (v > max) max = v;
				if (v < min) min = v;
			}
		}

		/// <summary>
		/// The largest and smallest values; an empty array gives MinValue and MaxValue.
		/// </summary>
		public static void MaxMin<T>(T[] a, out T max, out T min) where T : unmanaged, INumber<T>, IMinMaxValue<T>
		{
			max = T.MinValue;
			min = T.MaxValue;
			foreach (T v in a)
			{
				if (v > max) max = v;
				if (v < min) min = v;
			}
		}

		private static int CountZero<T>(Span<T> buffer) where T : unmanaged, INumber<T>
		{
			int n = 0;
			foreach (T v in buffer)
				if (v == T.Zero) n++;
			return n;
		}

		/// <summary>
		/// Elements at or below the clip value raised by the tolerance, and elements where the clip
		/// grid is nodata, become nodata.
		/// </summary>
		private static void ClipToFloorSerial<T>(Span<T> inVector, Span<T> clipVector, T clipTolerance, T noData) where T : INumber<T>
		{
			for (int i = 0; i < inVector.Length; i++)
			{
				if (clipVector[i] == noData || inVector[i] <= clipVector[i] + clipTolerance)
					inVector[i] = noData;
			}
		}

		private static void ClipToFloorSerial<T>(Span<T> inVector, Span<T> clipVector, T noData) where T : INumber<T>
			=> ClipToFloorSerial(inVector, clipVector, T.Zero, noData);

		/// <summary>
		/// Applies a binary AND with <paramref name="andMask"/> to every element.
		/// </summary>
		public static void AndConstant(Span<float> bufferIO, float andMask)
		{
			int mask = BitConverter.SingleToInt32Bits(andMask);
			Span<int> bits = System.Runtime.InteropServices.MemoryMarshal.Cast<float, int>(bufferIO);
			for (int i = 0; i < bits.Length; i++)
				bits[i] &= mask;
		}

		public static void MultiplyConstant<T>(Span<T> bufferIO, T ratio) where T : INumber<T>
		{
			for (int i = 0; i < bufferIO.Length; i++)
				bufferIO[i] *= ratio;
		}

		/// <summary>
		/// result = a + b, element by element; <paramref name="result"/> may be <paramref name="a"/> or
		/// <paramref name="b"/>, and is made or grown to their length.
		/// </summary>
		public static void ArrayAddAll<T>(T[] a, T[] b, ref T[] result) where T : INumber<T>
		{
			EnsureArraySize(ref result, a.Length);
			for (int i = 0; i < a.Length; i++)
				result[i] = a[i] + b[i];
		}

		/// <summary>
		/// result = a - b, element by element; where a or b is nodata the result is
		/// <paramref name="noDataResult"/>. A null nodata value is never matched.
		/// </summary>
		public static void ArraySubtractAll<T>(T[] a, T[] b, ref T[] result, T? noDataA, T? noDataB, T? noDataResult) where T : struct, INumber<T>
		{
			EnsureArraySize(ref result, a.Length);
			T nd = noDataResult.GetValueOrDefault();
			for (int i = 0; i < a.Length; i++)
				result[i] = (noDataA.HasValue && a[i] == noDataA.Value) || (noDataB.HasValue && b[i] == noDataB.Value) ? nd : a[i] - b[i];
		}

		public static void ArrayCopyAll<T>(this T[] source, ref T[] dest)
		{
			EnsureArraySize(ref dest, source.Length);
			Array.Copy(source, dest, source.Length);
		}

		/// <summary>
		/// Copies while replacing <paramref name="noData"/> by <paramref name="replacement"/>.
		/// </summary>
		public static void ArrayCopyAll<T>(this T[] source, ref T[] dest, T noData, T replacement) where T : IEquatable<T>
		{
			EnsureArraySize(ref dest, source.Length);
			for (int i = 0; i < source.Length; i++)
				dest[i] = source[i].Equals(noData) ? replacement : source[i];
		}

		/// <summary>
		/// Copies a two-dimensional array into <paramref name="dest"/> row by row.
		/// </summary>
		public static void ArrayCopyAll<T>(this T[,] source, ref T[] dest)
		{
			EnsureArraySize(ref dest, source.Length);
			int i = 0;
			foreach (T v in source)
				dest[i++] = v;
		}
	}
}
