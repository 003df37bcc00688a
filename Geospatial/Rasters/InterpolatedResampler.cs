/*
 * Blends two float resamplers by a fixed ratio: 0 uses only the first and 1 uses only the second.
 * Any other ratio evaluates both into separate buffers and combines them in place through
 * Buffers.LinearInterpolate, passing the first resampler's no-data value, or 0 when it has none.
 * The valid extent is the overlap of the two sources' extents.
 */
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Buffers;
using Utility;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class InterpolatedResampler : IResample<float>
{
    private readonly float _ratio;
    private readonly IResample<float> _fromResampler;
    private readonly IResample<float> _toResampler;
    public Extent ValidExtent => _fromResampler.ValidExtent.Intersection(_toResampler.ValidExtent);
    public float? NoDataValue => _fromResampler.NoDataValue;

    public InterpolatedResampler(IResample<float> fromResampler, IResample<float> toResampler, float ratio)
    {
        _fromResampler = fromResampler;
        _toResampler = toResampler;
        _ratio = ratio;
    }

    public void Resample(ResampleArgs args, Memory<float> outData)
    {
        // These exact comparisons skip the second read and the pooled buffer when one source alone
        // gives the answer.
        if (_ratio == 0)
        {
            _fromResampler.Resample(args, outData);
            return;
        }
        else if (_ratio == 1)
        {
            _toResampler.Resample(args, outData);
            return;
        }
        _fromResampler.Resample(args, outData);
        // Same length as outData and pre-filled with no-data or 0; it goes back to the pool when
        // the method ends.
        using var owner = SharedMemoryPool<float>.Rent(outData.Length, NoDataValue ?? 0, out var secondBuffer);
        _toResampler.Resample(args, secondBuffer);
        // The blend overwrites the first source's values in outData, so outData must already hold
        // them at this point.
        Buffers.LinearInterpolate(outData.Span, secondBuffer.Span, outData.Span, _ratio, NoDataValue ?? 0);
    }
    public void SamplePoints(Memory<Point> points, Memory<float> outData, SamplingParams sampleParams = default)
    {
        if (_ratio == 0)
        {
            _fromResampler.SamplePoints(points, outData, sampleParams);
            return;
        }
        else if (_ratio == 1)
        {
            _toResampler.SamplePoints(points, outData, sampleParams);
            return;
        }
        // Same order as Resample: the first source fills outData, then the second fills a pooled
        // buffer, then they are blended.
        _fromResampler.SamplePoints(points, outData, sampleParams);
        using var owner = SharedMemoryPool<float>.Rent(outData.Length, NoDataValue ?? 0, out var secondBuffer);
        _toResampler.SamplePoints(points, secondBuffer, sampleParams);
        Buffers.LinearInterpolate(outData.Span, secondBuffer.Span, outData.Span, _ratio, NoDataValue ?? 0);
    }
}
