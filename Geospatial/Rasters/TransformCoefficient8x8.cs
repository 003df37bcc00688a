/*
 * Holds eight coefficients, A to H, taken from one column of an 8-row array. For a given tr, it
 * collapses the tr-dependent terms into three coefficients.
 */
using System;

using Math = System.Math;

namespace Geospatial.Rasters
{
    /// <summary>Stores out-of-order array of 8 (one each per row) coefficients in runof 8
    /// returns them in logical order about the row (sc).
    /// </summary>
    public struct TransformCoefficient8x8
    {
        public readonly double A;
        public readonly double B;
        public readonly double C;
        public readonly double D;
        public readonly double E;
        public readonly double F;
        public readonly double G;
        public readonly double H;

        public TransformCoefficient8x8(double[,] rhs, int m)
        {
            A = Clean(rhs[0, m]);
            B = Clean(rhs[1, m]);
            C = Clean(rhs[2, m]);
            D = Clean(rhs[3, m]);
            E = Clean(rhs[4, m]);
            F = Clean(rhs[5, m]);
            G = Clean(rhs[6, m]);
            H = Clean(rhs[7, m]);
        }

        /// <summary>
        /// Rounds to 10 decimal places, so a tiny residue such as 1.00000000000004 becomes exactly
        /// 1.
        /// </summary>
        private static double Clean(double input) => Math.Round(input, 10);

        public void RasterRowCoefficients(double tr, out double intercept, out double coefSC, out double coefSC2)
        {
            // Horner form: intercept = A + C·tr + F·tr², coefSC = B + D·tr + H·tr², and coefSC2 =
            // E + G·tr.
            intercept = A + (C + F * tr) * tr;
            coefSC = B + (D + H * tr) * tr;
            coefSC2 = E + G * tr;
        }

        public void RasterRowCoefficients(int tr, out double intercept, out double coefSC, out double coefSC2)
        {
            // An integer tr is shifted by half a unit, so row 3 is evaluated at 3.5.
            double halftr = tr + 0.5;
            RasterRowCoefficients(halftr, out intercept, out coefSC, out coefSC2);
        }
    }
}
