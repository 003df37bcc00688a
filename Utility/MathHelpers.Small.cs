using System.Numerics;

namespace Utility
{
	// Helpers on two or three values.
	public static partial class MathHelpers
	{
		public static int BinarySearch<T>(List<T> collection, T target) where T : IComparable<T> => BinarySearch((IList<T>)collection, target);

		public static int BinarySearch<T>(T[] collection, T target) where T : IComparable<T> => BinarySearch((IList<T>)collection, target);

		public static T Max3<T>(T a, T b, T c) where T : INumber<T> => T.Max(a, T.Max(b, c));

		public static T Min3<T>(T a, T b, T c) where T : INumber<T> => T.Min(a, T.Min(b, c));

		public static void MaxMin3<T>(T a, T b, T c, out T max, out T min) where T : INumber<T>
		{
			max = Max3(a, b, c);
			min = Min3(a, b, c);
		}

		/// <summary>
		/// Swaps the two values when the first is larger, so that afterwards a &lt;= b.
		/// </summary>
		public static void SwapIfLarger<T>(ref T a, ref T b) where T : INumber<T>
		{
			if (a > b)
				(a, b) = (b, a);
		}

		/// <summary>
		/// Sorts the three values ascending.
		/// </summary>
		public static void Sort3<T>(ref T a, ref T b, ref T c) where T : INumber<T>
		{
			SwapIfLarger(ref a, ref b);
			SwapIfLarger(ref b, ref c);
			SwapIfLarger(ref a, ref b);
		}

		/// <summary>
		/// The smallest of three values and its position, 0, 1 or 2; the first wins a tie.
		/// </summary>
		public static void Min3Index(double v0, double v1, double v2, ref int index, ref double min)
		{
			index = 0;
			min = v0;
			if (v1 < min) { index = 1; min = v1; }
			if (v2 < min) { index = 2; min = v2; }
		}

		/// <summary>
		/// Solves a·x + b·y = e, c·x + d·y = f. A singular system leaves x and y unchanged and
		/// returns false.
		/// </summary>
		public static bool Solve2x2(double a, double b, double c, double d, double e, double f, ref double x, ref double y)
		{
			double det = a * d - b * c;
			if (det == 0 || double.IsNaN(det))
				return false;
			x = (e * d - b * f) / det;
			y = (a * f - e * c) / det;
			return true;
		}
	}
}
