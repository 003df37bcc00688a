/*
 * Clamps integers and rounds doubles to a count of significant digits.
 */
using System;

namespace Utility.Extensions
{
    public static class NumericExtensions
    {
        public static int Bound(this int a, int lower, int upper)
        {
            // lower is tested first, so when lower exceeds upper, values below lower return lower.
            if( a < lower)
            {
                return lower;
            }

            if( a > upper)
            {
                return upper;
            }

            return a;
        }

        public static double RoundToSignificantDigits(this double d, int digits)
        {
            if (d == 0)
                return 0;

            // For 1234.5, Log10 is about 3.09, its floor is 3, and factor is 10^4; 0.12345 rounded
            // to 2 digits is 0.12, giving 1200. Math.Round breaks ties to even.
            var factor = Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(d))) + 1);
            return factor * Math.Round(d / factor, digits);
        }
    }
}
