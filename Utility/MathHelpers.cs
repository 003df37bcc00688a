using System.Buffers;
using MathUtil = System.Math;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using CommunityToolkit.HighPerformance;
using Utility.DataStructures;

namespace Utility
{
    public static partial class MathHelpers
    {
        public const float OneLessEpsilon = 0.9999999f;


        public static int BinarySearch<T>(IList<T> collection, T target) where T : IComparable<T>
        {
            var lowerIndex = 0;
            var upperIndex = collection.Count - 1;
            while (lowerIndex <= upperIndex)
            {
                var mid = GetMedian(lowerIndex, upperIndex);
                var result = collection[mid].CompareTo(target);
                if (result == 0)
                    return mid;
                if (result < 0)
                    lowerIndex = mid + 1;
                else
                    upperIndex = mid - 1;
            }

            return ~lowerIndex;
        }

        public static int BinarySearch<T>(IReadOnlyList<T> collection, T target) where T : IComparable<T>
        {
            var lowerIndex = 0;
            var upperIndex = collection.Count - 1;
            while (lowerIndex <= upperIndex)
            {
                var mid = GetMedian(lowerIndex, upperIndex);
                var result = collection[mid].CompareTo(target);
                if (result == 0)
                    return mid;
                if (result < 0)
                    lowerIndex = mid + 1;
                else
                    upperIndex = mid - 1;
            }

            return ~lowerIndex;
        }

        
        public static int BinarySearch<T>(IArray<T> collection, T target) where T : IComparable<T>
        {
            var lowerIndex = 0;
            var upperIndex = collection.Count - 1;
            while (lowerIndex <= upperIndex)
            {
                var mid = GetMedian(lowerIndex, upperIndex);
                var result = collection[mid].CompareTo(target);
                if (result == 0)
                    return mid;
                if (result < 0)
                    lowerIndex = mid + 1;
                else
                    upperIndex = mid - 1;
            }

            return ~lowerIndex;
        }
        
        /// <summary>
        /// From https://www.programmingalgorithms.com/algorithm/binary-search/c-sharp/
        /// </summary>
        private static int GetMedian(int low, int hi)
        {
            return low + ((hi - low) >> 1);
        }

        /// <summary>
        /// Linearly interpolate between min and max inclusive of each.
        /// Steps must be at least 1. Returns at least a single-element array.
        /// </summary>
        /// <param name="min">Minimum value</param>
        /// <param name="max">Maximum value</param>
        /// <param name="steps">Number of between-values to duild</param>
        /// <returns>Linearly interpolated values inclusive of bounds</returns>
        public static double[] LinearInterpolate(double min, double max, int steps)
        {
            if (steps < 1)
                throw new InvalidOperationException("Steps cannot be less than 1");

            double[] interp = new double[steps];

            interp[0] = min;
            for (int i = 1; i < steps - 1; i++)
                interp[i] = min + i * ((max - min) / (steps - 1));
            interp[steps - 1] = max;

            return interp;
        }

        // From http://stackoverflow.com/a/263416 and
        //  http://blogs.msdn.com/b/ericlippert/archive/2010/04/08/why-is-my-hashcode-changing.aspx
        public static int CombineHashCodes(int h1, int h2)
        {
            unchecked
            {
                return (((h1 << 5) + h1) ^ h2);
            }
        }

        /// <summary>
        /// Run a hash on N objects.
        /// </summary>
        public static int CombineHashCodes<T>(params T[] inputs)
        {
            int h = 5381;

            foreach (var input in inputs)
            {
                var x = input.GetHashCode();
                h = ((h << 5) + h) ^ x;
            }

            return h;
        }

        public static void Sort(IList<float> buffer)
        {
            var rentedIntBuffer = ArrayPool<int>.Shared.Rent(buffer.Count);
            var rentedFloatBuffer = ArrayPool<float>.Shared.Rent(buffer.Count);

            // Populate 'map' with integer indexes to represent 'array'
            for (int i = 0; i < buffer.Count; i++)
                rentedIntBuffer[i] = i;

            // Sort the array, using the map to track translated indexes
            QuickSort(buffer, rentedIntBuffer, 0, buffer.Count - 1);

            // Order the dependent scalar array to match the sorted 'array'
            for (int i = 0; i < buffer.Count; i++)
                rentedFloatBuffer[i] = buffer[rentedIntBuffer[i]];

            // 'Reconstruct' in place
            if (buffer is float[] arrayBuf)
                Buffer.BlockCopy(rentedFloatBuffer, 0, arrayBuf, 0, arrayBuf.Length * sizeof(float));
            else
            {
                for (int i = 0; i < buffer.Count; i++)
                    buffer[i] = rentedFloatBuffer[i];
            }

            ArrayPool<int>.Shared.Return(rentedIntBuffer);
            ArrayPool<float>.Shared.Return(rentedFloatBuffer);
        }

        public static int[] GetQuickSortMap<T>(IList<T> arr) where T : IComparable<T>
        {
            var map = new int[arr.Count];

            for(int i = 0; i < arr.Count; i++)
                map[i] = i;

            QuickSort(arr, map, 0, arr.Count - 1);

            return map;
        }

        private static void QuickSort<T>(IList<T> arr, int[] map, int left, int right) where T : IComparable<T>
        {
            if (left >= right) return;

            do
            {
                int i = left;
                int j = right;
                var pivot = map[i + ((j - i) >> 1)];
                do
                {
                    while (i < arr.Count && arr[pivot].CompareTo(arr[map[i]]) > 0) i++;
                    while (j >= 0 && arr[pivot].CompareTo(arr[map[j]]) < 0) j--;
                    if (i > j) break;
                    if (i < j)
                    {
                        var temp = map[i];
                        map[i] = map[j];
                        map[j] = temp;
                    }
                    i++;
                    j--;
                } while (i <= j);
                if ((j - left) <= (right - i))
                {
                    if (left < j) QuickSort(arr, map, left, j);
                    left = i;
                }
                else
                {
                    if (i < right) QuickSort(arr, map, i, right);
                    right = j;
                }
            } while (left < right);
        }

        /// <summary>
        /// Reduces a Clip to a parametric range, comprising the fraction
        ///  of the Clip's length which falls inside the range.
        /// </summary>
        /// <remarks>Not yet tested thoroughly.</remarks>
        public static bool ParametricFractions(
            double v0, double v1,
            double rangeHi, double rangeLo,
            out double t0, out double t1)
        {
            double valueMin, valueMax;
            bool forwardsClip;

            if (v0 <= v1)
            {
                valueMin = v0;
                valueMax = v1;
                forwardsClip = true;
            }
            else
            {
                valueMin = v1;
                valueMax = v0;
                forwardsClip = false;
            }

            // Detect unhittable case early.
            if (valueMax < rangeLo || valueMin > rangeHi)
            {
                t0 = Double.NaN;
                t1 = Double.NaN;
                return false;
            }

            // Detect all-hit case early.
            if (valueMin >= rangeLo && valueMax <= rangeHi)
            {
                t0 = 0;
                t1 = 1;
                return true;
            }

            double dValue = valueMax - valueMin;

            if (forwardsClip)
            {
                if (rangeLo <= valueMin)
                {
                    t0 = 0;
                }
                else
                {
                    t0 = (rangeLo - valueMin) / (dValue);
                }

                if (rangeHi >= valueMax)
                {
                    t1 = 1;
                }
                else
                {
                    t1 = (rangeHi - valueMin) / dValue;
                }
            }
            else // i.e. !forwardsClip
            {
                if (rangeHi >= valueMax)
                {
                    t0 = 0;
                }
                else
                {
                    t0 = (valueMax - rangeHi) / dValue;
                }


                if (rangeLo <= valueMin)
                {
                    t1 = 1;
                }
                else
                {
                    t1 = (valueMax - rangeLo) / dValue;
                }
            }

            return true;
        }

        /// <summary>
        /// Rounds a number to significant figures.
        /// For example: round 0.086312 to two significant figures = 0.086.
        /// From http://stackoverflow.com/a/15946931
        /// </summary>
        /// <param name="f"></param>
        /// <param name="figures"></param>
        /// <returns></returns>
        public static double RoundToSignificantFigures(float f, int figures)
        {
            if (f == 0 || float.IsNaN(f))
            {
                return f;
            }

            double scale = MathUtil.Pow(10, MathUtil.Floor(MathUtil.Log10(MathUtil.Abs(f))) + 1);
            return (float)(scale * MathUtil.Round(f / scale, figures));
        }

        /// <summary>
        /// Rounds a number to significant figures.
        /// For example: round 0.086312 to two significant figures = 0.086.
        /// From http://stackoverflow.com/a/15946931
        /// </summary>
        /// <param name="d"></param>
        /// <param name="figures"></param>
        /// <returns></returns>
        public static double RoundToSignificantFigures(double d, int figures)
        {
            if (d == 0 || double.IsNaN(d))
            {
                return d;
            }

            double scale = MathUtil.Pow(10, MathUtil.Floor(MathUtil.Log10(MathUtil.Abs(d))) + 1);
            return scale * MathUtil.Round(d / scale, figures);
        }

        /// <summary>
        /// From http://stackoverflow.com/a/10259803
        /// Other implementation: http://stackoverflow.com/a/26466986
        /// </summary>
        public static float RoundToSignificantBits(float f, int bitsOfPrecision)
        {
            if (f == 0 || float.IsNaN(f))
            {
                return f;
            }

            double exp = MathUtil.Truncate(MathUtil.Log((float)MathUtil.Abs(f), 2));
            float rounder = (float)MathUtil.Pow(2, exp);
            float fNormalised = f / rounder;

            int shifter = (int)MathUtil.Pow(2, bitsOfPrecision);
            float shifted = fNormalised * shifter;
            float rounded = (float)(MathUtil.Round(shifted) / shifter);

            return rounded * rounder;
        }

        public static uint NextLargerPowerOf2(uint x)
        {
        #if DEBUG
            if (x > Int32.MaxValue)
                throw new ArgumentException("Number will overflow when returning next larger power of 2. Overflow not yet supported.");
        #endif

            x--;
            x |= x >> 1;
            x |= x >> 2;
            x |= x >> 4;
            x |= x >> 8;
            x |= x >> 16;
            return x + 1;
        }

        [StructLayout(LayoutKind.Explicit)]
        public struct FastSqrtStruct
        {
            [FieldOffset(0)]
            public float FloatValue;

            [FieldOffset(0)]
            public int IntValue;

            /// <summary>
            /// About 30% faster than System.Math.Sqrt (at time of writing), but
            /// sometimes prone to degrade progressively when passed a negative number.
            /// </summary>
            /// <remarks>
            /// From http://stackoverflow.com/a/10874542
            /// </remarks>
            [MethodImpl(MethodImplOptions.AggressiveInlining)]
            public static float Sqrt(float value)
            {
                var helper = new FastSqrtStruct();
                helper.FloatValue = value;
                // Normal Sqrt algorithm works off binary exponents. Shifting the bit
                // will halve the exponent.
                helper.IntValue -= (1 << 23); // Subtract 1 from the exponent to achieve a normal float.
                helper.IntValue >>= 1; // Half the exponent of the number.
                helper.IntValue += (1 << 29); // Re-add one so that it approaches the proper number, but be weary of bias. Play with this value to increase the accuracy.
                return helper.FloatValue;
            }
        }

        /// <summary>
        /// In-place column-interchange version of Gauss - Jordan elimination. a[0..n - 1][0..n - 1] is the input containing the matrix. b[0..n - 1][0..m - 1] is input containing the m right-hand side vectors. On output, a is replaced by its matrix inverse, and b is replaced by the corresponding set of solution vectors.y. (Stolen from Numerical Recipes)
        /// </summary>
        /// <param name="a">n x n matrix</param>
        /// <param name="b">n x m matrix</param>
        public static void GaussJordan(double[,] a, double[,] b, bool makeInverse = false)
        {
            GaussJordan(a.AsSpan2D(), b.AsSpan2D(), makeInverse);
        }

        /// <summary>
        /// In-place column-interchange version of Gauss - Jordan elimination. a[0..n - 1][0..n - 1] is the input containing the matrix. b[0..n - 1][0..m - 1] is input containing the m right-hand side vectors. On output, a is replaced by its matrix inverse, and b is replaced by the corresponding set of solution vectors.y. (Stolen from Numerical Recipes)
        /// </summary>
        /// <param name="a">n x n matrix</param>
        /// <param name="b">n x m matrix</param>
        public static void GaussJordan(Span2D<double> a, Span2D<double> b, bool makeInverse = false)
        {
            var n = a.Height;

            if (n <= 32)
            {
                Span<int> ipiv = stackalloc int[n + 1];
                Span<int> indxr = stackalloc int[n];
                Span<int> indxc = stackalloc int[n];

                gr(ipiv, indxr, indxc, a, b, makeInverse);
            }
            else // dynamic allocs for greater than 32 n
            {
                Memory<int> ipivMemory = new int[n + 1];
                Memory<int> indxrMemory = new int[n];
                Memory<int> indxcMemory = new int[n];

                gr(ipivMemory.Span, indxrMemory.Span, indxcMemory.Span, a, b, makeInverse);
            }
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void gr(Span<int> ipiv, Span<int> indxr, Span<int> indxc,
            Span2D<double> a, Span2D<double> b, bool makeInverse)
        {
            var n = a.Height;
            var m = b.Width;

            var n_1 = n - 1;
            var m_1 = m - 1;

            for (var j = 0; j <= n_1; j++)
            {
                ipiv[j] = -1;
            }

            int irow = 0, icol = 0;
            for (var i = 0; i <= n_1; i++)
            {
                double big = 0.0;
                double pivinv;
                for (var j = 0; j <= n_1; j++)
                {
                    if (ipiv[j] != 0)
                    {
                        for (var k = 0; k <= n_1; k++)
                        {
                            if (ipiv[k] == -1)
                            {
                                if (MathUtil.Abs(a[j, k]) > big)
                                {
                                    big = MathUtil.Abs(a[j, k]);
                                    irow = j;
                                    icol = k;
                                }
                            }
                            else if (ipiv[k] > 0)
                            {
                                throw new Exception("Matrix is singular");
                            }
                        }
                    }
                }

                ipiv[icol] = ipiv[icol] + 1;
                if (irow != icol)
                {
                    for (var l = 0; l <= n_1; l++)
                    {
                        var tt = a[irow, l];
                        a[irow, l] = a[icol, l];
                        a[icol, l] = tt;
                    }

                    for (var l = 0; l <= m_1; l++)
                    {
                        var tt = b[irow, l];
                        b[irow, l] = b[icol, l];
                        b[icol, l] = tt;
                    }
                }

                indxr[i] = irow;
                indxc[i] = icol;

                if (a[icol, icol] == 0.0) { throw new Exception("Matrix is singular"); }

                pivinv = 1.0 / a[icol, icol];
                a[icol, icol] = 1.0;
                for (var l = 0; l <= n_1; l++) { a[icol, l] = a[icol, l] * pivinv; }

                for (var l = 0; l <= m_1; l++) { b[icol, l] = b[icol, l] * pivinv; }

                for (var l1 = 0; l1 <= n_1; l1++)
                {
                    if (l1 != icol)
                    {
                        var tt = a[l1, icol];
                        a[l1, icol] = 0.0;
                        for (var l = 0; l <= n_1; l++) { a[l1, l] = a[l1, l] - (a[icol, l] * tt); }

                        for (var l = 0; l <= m - 1; l++) { b[l1, l] = b[l1, l] - (b[icol, l] * tt); }
                    }
                }
            }

            if (makeInverse)
            {
                for (var l = n_1; l >= 0; l = l - 1)
                {
                    if (indxr[l] != indxc[l])
                    {
                        for (var k = 0; k <= n_1; k++)
                        {
                            var tt = a[k, indxr[l]];
                            a[k, indxr[l]] = a[k, indxc[l]];
                            a[k, indxc[l]] = tt;
                        }
                    }
                }
            }
        }

        /// <returns>true on success, else false</returns>
        public static bool SolveTridiagonal(float[] a, float[] b, float[] c, float[] r, ref float[] u,
            int n = -1)
        {
            if (a == null || b == null || c == null || r == null)
                return false;
            if (n == -1)
                n = a.Length;
            if (n == 0 || b.Length < n || c.Length < n || r.Length < n)
                return false;
            if (b[0] == 0.0)
                return false;

            if (u == null || u.Length < n)
                u = new float[n];

            float bet;
            float[] gam = new float[n];
            bet = b[0];
            u[0] = r[0] / bet;
            for (int j = 1; j < n; j++)
            {
                gam[j] = c[j - 1] / bet;
                bet = b[j] - a[j] * gam[j];
                if (bet == 0.0)
                    return false;
                u[j] = (r[j] - a[j] * u[j - 1]) / bet;
            }
            for (int j = n - 2; j >= 0; j--)
            {
                u[j] = u[j] - gam[j + 1] * u[j + 1];
            }

            return true;
        }

        public static bool SolveTridiagonal(double[] a, double[] b, double[] c, double[] r, ref double[] u,
            int n = -1)
        {
            if (a == null || b == null || c == null || r == null)
                return false;
            if (n == -1)
                n = a.Length;
            if (n == 0 || b.Length < n || c.Length < n || r.Length < n)
                return false;
            if (b[0] == 0.0)
                return false;

            if (u == null || u.Length < n)
                u = new double[n];

            double bet;
            double[] gam = new double[n];
            bet = b[0];
            u[0] = r[0] / bet;
            for (int j = 1; j < n; j++)
            {
                gam[j] = c[j - 1] / bet;
                bet = b[j] - a[j] * gam[j];
                if (bet == 0.0)
                    return false;
                u[j] = (r[j] - a[j] * u[j - 1]) / bet;
            }
            for (int j = n - 2; j >= 0; j--)
            {
                u[j] = u[j] - gam[j + 1] * u[j + 1];
            }

            return true;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void Swap<T>(ref T n1, ref T n2) where T : struct
        {
            var temp = n1;
            n1 = n2;
            n2 = temp;
        }

        /// <summary>
        /// Quadratic formula! x1 = root 1, x2 = root 2
        /// </summary>
        public static void Quadratic(double a, double b, double c, out double x1, out double x2)
        {
            var sqrt = MathUtil.Sqrt(b * b - 4 * a * c);
            x1 = (-b + sqrt) / (2 * a);
            x2 = (-b - sqrt) / (2 * a);
        }

        /// <summary>
        /// Adds two angles together, returning a sum in the range (-truncate, truncate)
        /// where truncate = PI.
        /// </summary>
        public static double AddAngles(double angle1, double angle2)
        {
            return MathUtil.IEEERemainder(angle1 + angle2, 2 * MathUtil.PI);
        }

        /// <summary>
        /// Performs Gauss-Legendre quadrature and returns abscissas/weights specific 
        ///  to 1D bounds of 0-1.
        /// </summary>
        public static double GaussianQuadraturePoint(int n1to5, int index)
        {
            switch (n1to5)
            {
                case 1:
                    switch (index)
                    {
                        case 0:
                            return 0.5;
                        default:
                            break;
                    } break;
                case 2:
                    switch (index)
                    {
                        case 0: return 0.2113248654;
                        case 1: return 0.7886751346;
                        default:
                            break;
                    } break;
                case 3:
                    switch (index)
                    {
                        case 0: return 0.1127016654;
                        case 1: return 0.5000000000;
                        case 2: return 0.8872983346;
                        default:
                            break;
                    }
                    break;
                case 4:
                    switch (index)
                    {
                        case 0: return 0.0694318442;
                        case 1: return 0.3300094783;
                        case 2: return 0.6699905218;
                        case 3: return 0.9305681558;
                        default:
                            break;
                    }
                    break;
                case 5:
                    switch (index)
                    {
                        case 0: return 0.0469100771;
                        case 1: return 0.2307653450;
                        case 2: return 0.5000000000;
                        case 3: return 0.7692346551;
                        case 4: return 0.9530899230;
                        default:
                            break;
                    }
                    break;
            }

            throw new Exception("GaussianQuadraturePoint error n1to5 or index parameter not handled");
        }

        /// <summary>
        /// Performs Gauss-Legendre quadrature and returns abscissas/weights specific 
        ///  to 1D bounds of 0-1.
        /// </summary>
        public static double GaussianQuadratureWeight(int n1to5, int index)
        {
            switch (n1to5)
            {
                case 1:
                    switch (index)
                    {
                        case 0:
                            return 1;
                        default:
                            break;
                    } break;
                case 2:
                    return 0.5000000000;
                case 3:
                    switch (index)
                    {
                        case 0: return 0.2777777778;
                        case 1: return 0.4444444445;
                        case 2: return 0.2777777778;
                        default:
                            break;
                    }
                    break;
                case 4:
                    switch (index)
                    {
                        case 0: return 0.1739274226;
                        case 1: return 0.3260725774;
                        case 2: return 0.3260725774;
                        case 3: return 0.1739274226;
                        default:
                            break;
                    }
                    break;
                case 5:
                    switch (index)
                    {
                        case 0: return 0.1184634425;
                        case 1: return 0.2393143353;
                        case 2: return 0.2844444444;
                        case 3: return 0.2393143353;
                        case 4: return 0.1184634425;
                        default:
                            break;
                    }
                    break;
            }

            throw new Exception("GaussianQuadratureWeight error n1to5 or index parameter not handled");
        }

        public static string DoubleToSigFigString(double val, int sigFigs)
        {
            // error cases to handle
            if (val == 0)
                return "0";

            if (Double.IsNaN(val) || Double.MaxValue == val || sigFigs <= 0)
                return "";

            double abs = MathUtil.Abs(val);
            int integerDigits = (abs >= 1) ? ((int)MathUtil.Floor(MathUtil.Log10(abs)) + 1) : 0;

            // how many decimal values should we use? No need to waste time / space on unnecessary decmials,
            //  but also we need extra decimals for very large or small numbers.
            int decimalDigits = sigFigs - integerDigits;

            string valString;
            if (abs >= 1)
            {
                if (decimalDigits > 0)
                {
                    valString = val.ToString($"N{decimalDigits}");
                }
                else
                {
                    valString = val.ToString("N0");
                }
            }
            else
            {
                decimalDigits = sigFigs - (int)MathUtil.Floor(MathUtil.Log10(abs)) - 1;
                valString = val.ToString($"F{decimalDigits}");
            }

            return valString;
        }


        /// <summary>
        /// Is faster for some reason (some numbers are just magic).
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static float FastSqrt(float value)
        {
            var helper = new FastSqrtStruct();
            helper.FloatValue = value;
            // Normal Sqrt algorithm works off binary exponents. Shifting the bit
            // will halve the exponent.
            helper.IntValue -= (1 << 23); // Subtract 1 from the exponent to achieve a normal float.
            helper.IntValue >>= 1; // Half the exponent of the number.
            helper.IntValue += (1 << 29); // Re-add one so that it approaches the proper number, but be weary of bias. Play with this value to increase the accuracy.

            return helper.FloatValue;
        }
    }
}
