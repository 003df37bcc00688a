/*
 * Wraps a raster and transforms every result in place after the wrapped raster fills it, for
 * resampling, point sampling and range reads alike. The extent, no-data value and grid pass
 * through unchanged, and the no-data value is handed to the transformer on each call.
 */
using Geospatial.Transformers;
using Geospatial.Vectors;
using System;

namespace Geospatial.Rasters;
internal class ValueTransformedRasterizer<T> : IRaster<T> where T : unmanaged, IEquatable<T>
{
    private readonly IRaster<T> _raster;
    protected readonly IValueTransformer<T> _transformer;

    public Extent ValidExtent => _raster.ValidExtent;
    public T? NoDataValue => _raster.NoDataValue;
    public RasterDefinition RasterDefinition => _raster.RasterDefinition;

    public ValueTransformedRasterizer(IRaster<T> resampler, IValueTransformer<T> transformer)
    {
        _raster = resampler;
        _transformer = transformer;
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        _raster.Resample(args, outData);
        // Must follow the read, because the transformer works in place on outData.
        _transformer.Transform(outData, NoDataValue);
    }

    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        _raster.SamplePoints(points, outData, sampleParams);
        _transformer.Transform(outData, NoDataValue);
    }

    public void GetRange(PixelRange range, Memory<T> outData)
    {
        _raster.GetRange(range, outData);
        _transformer.Transform(outData, NoDataValue);
    }
}
