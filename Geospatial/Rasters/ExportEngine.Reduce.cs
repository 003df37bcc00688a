using System;
using System.Numerics;

namespace Geospatial.Rasters;

public static partial class ExportEngine
{
    /// <summary>
    /// Halves one source tile into a quadrant of the output tile: output cell (rowOff + r,
    /// colOff + c) is the mean of source cells (2r, 2c), (2r, 2c + 1), (2r + 1, 2c) and
    /// (2r + 1, 2c + 1) that are not ndv (ndv when all four are). Both tiles are tileSize cells
    /// per side; integer types round the mean to the nearest value.
    /// </summary>
    static void AverageInternal<T>(Span<T> src, Span<T> dst, int tileSize, T ndv, int rowOff, int colOff)
        where T : unmanaged, INumber<T>
    {
        int half = tileSize / 2;
        bool integral = T.CreateSaturating(0.5) == T.Zero;
        for (int r = 0; r < half; r++)
        {
            int s0 = 2 * r * tileSize;
            int s1 = s0 + tileSize;
            int d = (rowOff + r) * tileSize + colOff;
            for (int c = 0; c < half; c++)
            {
                double sum = 0;
                int n = 0;
                int sc = 2 * c;
                Accumulate(src[s0 + sc], ndv, ref sum, ref n);
                Accumulate(src[s0 + sc + 1], ndv, ref sum, ref n);
                Accumulate(src[s1 + sc], ndv, ref sum, ref n);
                Accumulate(src[s1 + sc + 1], ndv, ref sum, ref n);
                if (n == 0)
                {
                    dst[d + c] = ndv;
                    continue;
                }
                double mean = sum / n;
                dst[d + c] = T.CreateSaturating(integral ? Math.Round(mean, MidpointRounding.AwayFromZero) : mean);
            }
        }
    }

    static void Accumulate<T>(T v, T ndv, ref double sum, ref int n) where T : unmanaged, INumber<T>
    {
        if (v == ndv || T.IsNaN(v)) return;
        sum += double.CreateChecked(v);
        n++;
    }

    /// <summary>
    /// The class-value form of AverageInternal: each output cell takes the value found most often
    /// among its four source cells, ndv left out (ties go to the first in the order upper-left,
    /// upper-right, lower-left, lower-right; ndv when all four are ndv), so classes are never
    /// blended.
    /// </summary>
    static void SampleInternal<T>(Span<T> src, Span<T> dst, int tileSize, T ndv, int rowOff, int colOff)
        where T : unmanaged, IBinaryInteger<T>
    {
        int half = tileSize / 2;
        Span<T> four = stackalloc T[4];
        for (int r = 0; r < half; r++)
        {
            int s0 = 2 * r * tileSize;
            int s1 = s0 + tileSize;
            int d = (rowOff + r) * tileSize + colOff;
            for (int c = 0; c < half; c++)
            {
                int sc = 2 * c;
                four[0] = src[s0 + sc];
                four[1] = src[s0 + sc + 1];
                four[2] = src[s1 + sc];
                four[3] = src[s1 + sc + 1];
                T best = ndv;
                int bestCount = 0;
                for (int i = 0; i < 4; i++)
                {
                    if (four[i] == ndv) continue;
                    int count = 0;
                    for (int j = 0; j < 4; j++)
                        if (four[j] == four[i]) count++;
                    if (count > bestCount)
                    {
                        best = four[i];
                        bestCount = count;
                    }
                }
                dst[d + c] = best;
            }
        }
    }
}
