/*
 * Presents a resampler in another coordinate space defined by a reversible spatial transformer.
 * Resample maps the requested grid back into the wrapped resampler's space with the inverted
 * transformer, resamples there into a pooled buffer, and warps the result onto the requested grid.
 * Point sampling only maps the points back. The valid extent is transformed once, at construction.
 */
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;
using System.Buffers;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class TransformedResampler<T> : IResample<T> where T : unmanaged, IEquatable<T>
{
    private readonly IResample<T> _resampler;
    protected readonly ISpatialTransformer _transformer;
    protected readonly ISpatialTransformer _reversed;

    public Extent ValidExtent { get; }
    public T? NoDataValue => _resampler.NoDataValue;

    public TransformedResampler(IResample<T> resampler, ISpatialTransformer transformer)
    {
        // Both operations depend on the inverse, so a transformer without one is rejected.
        if (!transformer.IsReversible)
            throw new ArgumentException($"Must have a reversible transformer for TransformedResampler");
        _resampler = resampler;
        _transformer = transformer;
        _reversed = transformer.GetInvertedTransformer();
        ValidExtent = _resampler.ValidExtent.Transform(transformer);
    }


    public void Resample(ResampleArgs args, Memory<T> outData)
    {   
        var reversedArgs = args.Transform(_reversed);
        int len = reversedArgs.Raster.CellCount;
        using IMemoryOwner<T>? ownedMem = SharedMemoryPool<T>.Rent(len, NoDataValue ?? default, out Memory<T> resampledReversed);
        _resampler.Resample(reversedArgs, resampledReversed);
        // Warp uses the inverse transformer to find each output cell's position in the reversed
        // grid.
        RasterOperations.Warp(reversedArgs.Raster, resampledReversed, args.Raster, outData, _reversed);
    }

    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        var points2 = _reversed.Transform(points);
        _resampler.SamplePoints(points2, outData, sampleParams);
    }
}
