/*
 * Changes the element type of a resampler's output. Each request is served by the input resampler
 * into a pooled buffer of the source type, and a converter supplied by the caller then writes the
 * elements into the caller's buffer. The no-data value is given separately at construction and is
 * not taken from the input, so only the converter decides how source no-data cells map over.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Vectors;
using System.Numerics;
using Utility.Memory;

namespace Geospatial.Rasters;

public class ConvertTypeResampler<TFrom, TTo> : IResample<TTo>
    where TFrom : unmanaged, INumber<TFrom>
    where TTo : unmanaged, INumber<TTo>
{
    private readonly IResample<TFrom> _inputResampler;
    private readonly Action<Memory<TFrom>, Memory<TTo>> _converterAction;

    public Extent ValidExtent => _inputResampler.ValidExtent;
    public TTo? NoDataValue { get; }

 
    public ConvertTypeResampler(IResample<TFrom> input, Action<Memory<TFrom>, Memory<TTo>> converterAction, TTo? noDataValue)
    {
        NoDataValue = noDataValue;
        _inputResampler = input;
        _converterAction = converterAction;

    }

    public void Resample(ResampleArgs args, Memory<TTo> outData)
    {
        // The pooled buffer is returned when the method exits, so the converter must not keep a
        // reference to it.
        using var pooledOwner = SharedMemoryPool<TFrom>.Rent(args.Raster.CellCount, out var pooledMem);
        _inputResampler.Resample(args, pooledMem);

       _converterAction(pooledMem, outData);
    }


    public void SamplePoints(Memory<Point> points, Memory<TTo> outData, SamplingParams sampleParams = default)
    {
        using var pooledOwner = SharedMemoryPool<TFrom>.Rent(points.Length, out var pooledMem);
        _inputResampler.SamplePoints(points, pooledMem, sampleParams);
        _converterAction(pooledMem, outData);
    }
}
public static class ConvertTypeResamplers
{
    public static Action<Memory<float>, Memory<double>> FloatToDoubleConverter = (fromBuf, toBuf) =>
    {
        var fromSpan = fromBuf.Span;
        var toSpan = toBuf.Span;

        // Loops over the destination length, so a source shorter than the destination throws on
        // indexing.
        for (var i = 0; i < toSpan.Length; i++)
        {
            toSpan[i] = fromSpan[i];
        }
    };
    public static Action<Memory<double>, Memory<float>> DoubleToFloatConverter = (fromBuf, toBuf) =>
    {
        var fromSpan = fromBuf.Span;
        var toSpan = toBuf.Span;

        for (var i = 0; i < toSpan.Length; i++)
        {
            // Narrowing rounds to the nearest float, and doubles beyond float range become
            // infinity.
            toSpan[i] = (float)fromSpan[i];
        }
    };
}
