/*
 * Presents a multi-band raster of one element type as a raster of another by converting every
 * result it reads. Each call rents a pooled buffer of the input type, fills it from the input
 * raster with the same arguments, and passes it with the caller's buffer to the converter. Band
 * count, extent and raster definition come straight from the input. The no-data value is a
 * separate settable property that starts as null.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rasters;

internal class MultiBandRasterModifier<TIn, TOut> : IMultiBandRaster<TOut>
    where TIn : unmanaged, IEquatable<TIn>
    where TOut : unmanaged, IEquatable<TOut>
{
    private readonly IMultiBandRaster<TIn> _input;
    private readonly ConverterDelegates.ConvertTo<TIn, TOut> _converter;

    public int ProfileCount => _input.ProfileCount;
    public Extent ValidExtent => _input.ValidExtent;

    public TOut? NoDataValue { get; set; }
    public RasterDefinition RasterDefinition => _input.RasterDefinition;


    public MultiBandRasterModifier(IMultiBandRaster<TIn> input, ConverterDelegates.ConvertTo<TIn, TOut> converter)
    {
        _input = input;
        _converter = converter;
    }

    public void GetRange(PixelRange range, int bandIndex, Memory<TOut> result)
    {
        // Sized by the range's cell count so the input can write the whole range before
        // conversion.
        using var pooledOwner = SharedMemoryPool<TIn>.Rent(range.CellCount, out var pooledBuf);
        _input.GetRange(range, bandIndex, pooledBuf);
        _converter(pooledBuf, result);
    }

   

    public void Resample(ResampleArgs args, int bandIndex, Memory<TOut> result, ResampleCache cache = null)
    {
        var cellCount = args.Raster.CellCount;
        using var pooledOwner = SharedMemoryPool<TIn>.Rent(cellCount, out var pooledBuf);
        _input.Resample(args, bandIndex, pooledBuf);
        _converter(pooledBuf, result);
    }

    public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<TOut>[] result)
    {
        this.Resample_NaiiveLoop(args, bandStart, bandCount, result);
    }

    public void SamplePoints(Memory<Point> points, int bandStart, int bandCount, Memory<TOut>[] outData)
    {
        var pointCount = points.Length;
        // One pooled block holds every band. Example: 100 points and 3 bands rent 300 cells, and
        // band 1 is read and converted from cells 100 to 199.
        var cellCount = pointCount * bandCount;

        using var pooledOwner = SharedMemoryPool<TIn>.Rent(cellCount);
        var buffers = new Memory<TIn>[bandCount];

        for (var i = 0; i < bandCount; i++)
        {
            buffers[i] = pooledOwner.Memory.Slice(i * pointCount, pointCount);
        }
        _input.SamplePoints(points, bandStart, bandCount, buffers);

        for (var i = 0; i < bandCount; i++)
        {
            _converter(buffers[i], outData[i]);
        }
    }

    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<TOut> result)
    {
        using var pooledOwner = SharedMemoryPool<TIn>.Rent(points.Length);
        // Sliced to exactly one element per point before the input and converter use it.
        var buffer = pooledOwner.Memory.Slice(0, points.Length);
        _input.SamplePoints(points, bandIndex, buffer);
        _converter(buffer, result);
    }
}
