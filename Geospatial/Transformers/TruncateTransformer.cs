/*
 * Two float value transformers that cut each value down to a given number of binary precision bits
 * through Buffers.TruncateBinary.
 */
using System;
using Utility;

namespace Geospatial.Transformers;

public class TruncateTransformer : IValueTransformer<float>
{
    private readonly int _nbits;

    public TruncateTransformer(int nBitsPrecision)
    {
        _nbits = nBitsPrecision;
    }

    /// <summary>
    /// noDataValue is ignored here; every element of the span goes to TruncateBinary.
    /// </summary>
    public void Transform(Memory<float> data, float? noDataValue)
    {
        Buffers.TruncateBinary(data.Span, _nbits);
    }
}

public class TruncateValueTransformer : IValueTransformer<float>
{
    private readonly int _nBits;

    public TruncateValueTransformer(int nBits) => _nBits = nBits;

    public void Transform(Memory<float> data, float? noDataValue)
    {
        // With a no-data value the overload that receives it is used.
        if (noDataValue.HasValue)
        {
            Buffers.TruncateBinary(data.Span, _nBits, noDataValue.Value);
        }
        else
        {
            Buffers.TruncateBinary(data.Span, _nBits);
        }
    }
}
