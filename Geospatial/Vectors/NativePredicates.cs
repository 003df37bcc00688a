using System;
using System.Numerics;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Robust geometric predicates. The sign of each result is exact: a floating-point evaluation is
    /// used when its error bound proves the sign, and an exact integer evaluation otherwise.
    /// CounterClockwise is positive when a, b, c turn counter-clockwise, negative when clockwise and
    /// zero when they are colinear. InCircle is positive when d lies inside the circle through a, b,
    /// c (given counter-clockwise), negative outside and zero on it.
    /// </summary>
    public struct NativePredicates : IPredicates
    {
        private const double Epsilon = 1.1102230246251565e-16; // 2^-53
        private const double CcwErrBound = (3.0 + 16.0 * Epsilon) * Epsilon;
        private const double InCircleErrBound = (10.0 + 96.0 * Epsilon) * Epsilon;

        public static double CounterClockwise(Point a, Point b, Point c)
        {
            double detLeft = (a.X - c.X) * (b.Y - c.Y);
            double detRight = (a.Y - c.Y) * (b.X - c.X);
            double det = detLeft - detRight;
            double detSum;
            if (detLeft > 0.0)
            {
                if (detRight <= 0.0) return det;
                detSum = detLeft + detRight;
            }
            else if (detLeft < 0.0)
            {
                if (detRight >= 0.0) return det;
                detSum = -detLeft - detRight;
            }
            else
                return det;
            if (det >= CcwErrBound * detSum || -det >= CcwErrBound * detSum) return det;
            return ExactPredicates.Orient(a, b, c);
        }

        public static double InCircle(Point a, Point b, Point c, Point d)
        {
            double adx = a.X - d.X, bdx = b.X - d.X, cdx = c.X - d.X;
            double ady = a.Y - d.Y, bdy = b.Y - d.Y, cdy = c.Y - d.Y;
            double bdxcdy = bdx * cdy, cdxbdy = cdx * bdy;
            double alift = adx * adx + ady * ady;
            double cdxady = cdx * ady, adxcdy = adx * cdy;
            double blift = bdx * bdx + bdy * bdy;
            double adxbdy = adx * bdy, bdxady = bdx * ady;
            double clift = cdx * cdx + cdy * cdy;
            double det = alift * (bdxcdy - cdxbdy) + blift * (cdxady - adxcdy) + clift * (adxbdy - bdxady);
            double permanent = (Math.Abs(bdxcdy) + Math.Abs(cdxbdy)) * alift
                             + (Math.Abs(cdxady) + Math.Abs(adxcdy)) * blift
                             + (Math.Abs(adxbdy) + Math.Abs(bdxady)) * clift;
            double errBound = InCircleErrBound * permanent;
            if (det > errBound || -det > errBound) return det;
            return ExactPredicates.InCircle(a, b, c, d);
        }
    }

    /// <summary>
    /// The same predicates as NativePredicates, for the TIN factories that are parameterised on the
    /// predicate type: the fast floating-point result is kept when its error bound proves its sign.
    /// </summary>
    public struct FilteredPredicates : IPredicates
    {
        public static double CounterClockwise(Point a, Point b, Point c) { return NativePredicates.CounterClockwise(a, b, c); }
        public static double InCircle(Point a, Point b, Point c, Point d) { return NativePredicates.InCircle(a, b, c, d); }
    }

    /// <summary>
    /// Exact evaluation: every double is an integer times a power of two, so the coordinates are
    /// brought to one common power of two and the determinants are computed with BigInteger.
    /// Only the sign (-1, 0, 1) of the result is meaningful.
    /// </summary>
    internal static class ExactPredicates
    {
        public static double Orient(Point a, Point b, Point c)
        {
            var v = Scale(a.X, a.Y, b.X, b.Y, c.X, c.Y);
            BigInteger acx = v[0] - v[4], bcy = v[3] - v[5], acy = v[1] - v[5], bcx = v[2] - v[4];
            return (acx * bcy - acy * bcx).Sign;
        }

        public static double InCircle(Point a, Point b, Point c, Point d)
        {
            var v = Scale(a.X, a.Y, b.X, b.Y, c.X, c.Y, d.X, d.Y);
            BigInteger adx = v[0] - v[6], ady = v[1] - v[7];
            BigInteger bdx = v[2] - v[6], bdy = v[3] - v[7];
            BigInteger cdx = v[4] - v[6], cdy = v[5] - v[7];
            BigInteger alift = adx * adx + ady * ady;
            BigInteger blift = bdx * bdx + bdy * bdy;
            BigInteger clift = cdx * cdx + cdy * cdy;
            BigInteger det = alift * (bdx * cdy - cdx * bdy) + blift * (cdx * ady - adx * cdy) + clift * (adx * bdy - bdx * ady);
            return det.Sign;
        }

        private static BigInteger[] Scale(params double[] values)
        {
            var mant = new long[values.Length];
            var exp = new int[values.Length];
            int minExp = int.MaxValue;
            for (int i = 0; i < values.Length; i++)
            {
                Decompose(values[i], out mant[i], out exp[i]);
                if (mant[i] != 0) minExp = Math.Min(minExp, exp[i]);
            }
            var result = new BigInteger[values.Length];
            for (int i = 0; i < values.Length; i++)
                result[i] = mant[i] == 0 ? BigInteger.Zero : new BigInteger(mant[i]) << (exp[i] - minExp);
            return result;
        }

        /// <summary>value = mantissa * 2^exponent exactly (finite values only).</summary>
        private static void Decompose(double value, out long mantissa, out int exponent)
        {
            long bits = BitConverter.DoubleToInt64Bits(value);
            bool negative = bits < 0;
            int rawExp = (int)((bits >> 52) & 0x7FF);
            long frac = bits & 0xFFFFFFFFFFFFFL;
            if (rawExp == 0) exponent = -1074;
            else { frac |= 1L << 52; exponent = rawExp - 1075; }
            mantissa = negative ? -frac : frac;
        }
    }
}
