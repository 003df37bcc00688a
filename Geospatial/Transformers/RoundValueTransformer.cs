/*
 * Rounds floating-point values in place to a fixed number of binary or decimal digits. The
 * constructor picks the base once and stores a delegate that calls the RoundBase2 or RoundBase10
 * overload, with or without the no-data value, so Transform does no branching of its own.
 * RoundingConverters turns RoundTo presets into the base and digit count that FromRoundTo passes
 * on.
 */
using System;
using System.Numerics;
using Geospatial.Rasters;

namespace Geospatial.Transformers;

public partial class RoundValueTransformer<T>
    : IValueTransformer<T> where T : unmanaged, IBinaryFloatingPointIeee754<T>
{
    /// <summary>
    /// Fixed by the constructor; a base other than Base2 or Base10 throws before it is set.
    /// </summary>
    private readonly Action<Memory<T>, T?> RoundAction;

    public static RoundValueTransformer<T> FromRoundTo(RoundTo rounding)
    {
        var (baseNum, nExp) = RoundingConverters.Convert(rounding);
        return new RoundValueTransformer<T>(baseNum, nExp);
    }

    public RoundValueTransformer(RoundBase round, int nDigits)
    {
        if (round == RoundBase.Base2)
        {
            RoundAction = (data, ndv) =>
            {
                // With a no-data value the overload that takes it is used, otherwise the overload
                // without one.
                if (ndv.HasValue)
                {
                    RoundBase2(data, ndv.Value, nDigits);
                }
                else
                {
                    RoundBase2(data, nDigits);
                }
            };
        }
        else if (round == RoundBase.Base10)
        {
            RoundAction = (data, ndv) =>
            {
                if (ndv.HasValue)
                {
                    RoundBase10(data, ndv.Value, nDigits);
                }
                else
                {
                    RoundBase10(data, nDigits);
                }
            };
        }
        else
        {
            throw new NotSupportedException();
        }
    }

    public void Transform(Memory<T> data, T? noDataValue)
    {
        RoundAction(data, noDataValue);
    }
}

public static class RoundingConverters
{
    /// <summary>
    /// Decimal presets give digits after the point, e.g. Hundredths gives (Base10, 2); binary
    /// presets give a power of two, e.g. Sixteenths gives (Base2, 4) since 2^4 = 16. None maps to
    /// int.MaxValue digits, and any unlisted value throws NotSupportedException.
    /// </summary>
    public static (RoundBase baseNum, int nExp) Convert(RoundTo rounding)
    {
        if (rounding == RoundTo.None)
        {
            return (RoundBase.Base10, int.MaxValue);
        }
        else if (rounding == RoundTo.Tenths)
        {
            return (RoundBase.Base10, 1);
        }
        else if (rounding == RoundTo.Hundredths)
        {
            return (RoundBase.Base10, 2);
        }
        else if (rounding == RoundTo.Thousandths)
        {
            return (RoundBase.Base10, 3);
        }
        else if (rounding == RoundTo.Sixteenths)
        {
            return (RoundBase.Base2, 4);
        }
        else if (rounding == RoundTo.ThirtySeconds)
        {
            return (RoundBase.Base2, 5);
        }
        else if (rounding == RoundTo.SixtyFourths)
        {
            return (RoundBase.Base2, 6);
        }
        else if (rounding == RoundTo.HundredTwentyEighths)
        {
            return (RoundBase.Base2, 7);
        }
        if (rounding == RoundTo.ThousandTwentyFourths)
        {
            return (RoundBase.Base2, 8);
        }
        else
        {
            throw new NotSupportedException();
        }
    }

    /// <summary>
    /// Returns the numeric radix of a RoundBase, 2 or 10; other values throw.
    /// </summary>
    public static int RoundBaseToInt(RoundBase b)
    {
        if (b == RoundBase.Base2)
        {
            return 2;
        }
        else if (b == RoundBase.Base10)
        {
            return 10;
        }
        else
        {
            throw new NotSupportedException();
        }
    }
}
