using System;
using System.Numerics;

namespace Geospatial.Transformers;

public partial class RoundValueTransformer<T>
{
    /// <summary>
    /// Rounds each value to the nearest 1/2^nDigits. Scaling by a power of two is exact, so only
    /// the rounding itself changes the value.
    /// </summary>
    private static void RoundBase2(Memory<T> data, int nDigits) =>
        RoundEach(data, null, x => T.ScaleB(T.Round(T.ScaleB(x, nDigits)), -nDigits));

    private static void RoundBase2(Memory<T> data, T noDataValue, int nDigits) =>
        RoundEach(data, noDataValue, x => T.ScaleB(T.Round(T.ScaleB(x, nDigits)), -nDigits));

    /// <summary>
    /// Rounds each value to nDigits decimal places. int.MaxValue digits (RoundTo.None) leaves the
    /// data as it is.
    /// </summary>
    private static void RoundBase10(Memory<T> data, int nDigits) => RoundBase10Internal(data, null, nDigits);

    private static void RoundBase10(Memory<T> data, T noDataValue, int nDigits) => RoundBase10Internal(data, noDataValue, nDigits);

    private static void RoundBase10Internal(Memory<T> data, T? noDataValue, int nDigits)
    {
        if (nDigits == int.MaxValue)
            return;
        RoundEach(data, noDataValue, x => T.Round(x, nDigits));
    }

    /// <summary>
    /// Cells equal to the no-data value are left untouched.
    /// </summary>
    private static void RoundEach(Memory<T> data, T? noDataValue, Func<T, T> round)
    {
        var span = data.Span;
        for (int i = 0; i < span.Length; i++)
        {
            if (noDataValue.HasValue && span[i] == noDataValue.Value)
                continue;
            span[i] = round(span[i]);
        }
    }
}
