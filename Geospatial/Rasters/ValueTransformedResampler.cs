/*
 * Wraps a resampler and transforms each resampled or sampled buffer in place after the wrapped
 * resampler fills it. The no-data value is passed along with each call.
 */
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Buffers;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class ValueTransformedResampler<T> : IResample<T> where T : unmanaged, IEquatable<T>
{
    private readonly IResample<T> _resampler;
    protected readonly IValueTransformer<T> _transformer;

    public Extent ValidExtent => _resampler.ValidExtent;
    public T? NoDataValue => _resampler.NoDataValue;

    public ValueTransformedResampler(IResample<T> resampler, IValueTransformer<T> transformer)
    {
        _resampler = resampler;
        _transformer = transformer;
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        _resampler.Resample(args, outData);
        // Runs after the fill, because the transformer overwrites outData in place.
        _transformer.Transform(outData, NoDataValue);
    }

    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        _resampler.SamplePoints(points, outData, sampleParams);
        _transformer.Transform(outData, NoDataValue);
    }
}
