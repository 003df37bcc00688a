/*
 * Gives a grid to a resampler that has none, so it can be used as a raster. Resample and point
 * sampling pass straight through. GetRange turns a pixel range into a subraster of the assigned
 * grid and resamples onto it. The valid extent comes from the assigned grid, not from the
 * resampler.
 */
using Geospatial.Vectors;
using System;
using System.Buffers;

namespace Geospatial.Rasters;
internal class VirtualRaster<T> : IRaster<T> where T : unmanaged, IEquatable<T>
{
    private readonly IResample<T> _res;

    public Extent ValidExtent => RasterDefinition.Extent;
    public T? NoDataValue => _res.NoDataValue;

    public RasterDefinition RasterDefinition { get; }

    public VirtualRaster(IResample<T> res, RasterDefinition rdef)
    {
        _res = res;
        RasterDefinition = rdef;
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        _res.Resample(args, outData);
    }
    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        _res.SamplePoints(points, outData, sampleParams);
    }

    public void GetRange(PixelRange range, Memory<T> outData)
    {
        // A range of 10 rows by 20 columns gives a 200-cell subraster, so outData should hold 200
        // values.
        RasterDefinition subrasterDef = RasterDefinition.GetSubRaster(range);
        ResampleArgs rap = new ResampleArgs(subrasterDef);
        Resample(rap, outData);
    }
}
