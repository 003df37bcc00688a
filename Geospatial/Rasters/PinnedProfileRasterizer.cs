/*
 * Exposes one band of a multi-band raster as a single-band raster. The band index is fixed at
 * construction and passed with every resample and point-sampling call, while extent, no-data value
 * and raster definition come from the source. The sampling parameters given to SamplePoints are
 * not passed on.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rasters;
internal class PinnedProfileRasterizer<T> : IRaster<T> where T : unmanaged, IEquatable<T>
{
    private readonly IMultiBandRaster<T> _ds;
    private readonly int _pfIdx;

    public Extent ValidExtent => _ds.ValidExtent;
    public T? NoDataValue => _ds.NoDataValue;
    public RasterDefinition RasterDefinition => _ds.RasterDefinition;


    public PinnedProfileRasterizer(IMultiBandRaster<T> data, int pf)
    {
        _ds = data;
        _pfIdx = pf;
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        _ds.Resample(args, _pfIdx, outData);
    }
    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        _ds.SamplePoints(points, _pfIdx, outData);
    }
}
