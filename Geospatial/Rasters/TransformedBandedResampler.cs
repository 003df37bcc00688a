/*
 * Shows a multi-band resampler in another coordinate space. Requests in the target space are
 * mapped back with the inverse transformer, resampled from the base into a pooled buffer, and
 * warped into the caller's grid. Points are mapped back the same way. Band count and no-data value
 * come from the base.
 */
using CommunityToolkit.HighPerformance.Buffers;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rasters;

internal class TransformedBandedResampler<T>(IMultiBandResampler<T> baseRes, ISpatialTransformer transformer) : IMultiBandResampler<T>
    where T : unmanaged, IEquatable<T>
{
    private readonly IMultiBandResampler<T> _baseRes = baseRes;
    private  readonly ISpatialTransformer _transformer = transformer;
    protected readonly ISpatialTransformer _reversed = transformer.GetInvertedTransformer();

    public int ProfileCount => _baseRes.ProfileCount;

    /// <summary>
    /// Computed once at construction by transforming the base's extent. A non-finite result, or any
    /// exception during the transform, gives EffectivelyInfinite. Later changes to the base extent
    /// are not reflected.
    /// </summary>
    public Extent ValidExtent { get; } = new Func<Extent>(() =>
    {
        try
        {
            var result = transformer.TransformExtentRasterized(baseRes.ValidExtent);
            if (!result.IsFinite())
            {
                result = Extent.EffectivelyInfinite;
            }
            return result;
        }
        catch
        {
            return Extent.EffectivelyInfinite;
        }
    })();

    public T? NoDataValue => _baseRes.NoDataValue;
        

    public void Resample(ResampleArgs args, int profileIndex, Memory<T> outData, ResampleCache cache = null)
    {
        // Fills the buffer first so that, if the request cannot be mapped back, outData already
        // holds no-data.
        args.EnsureBuffer(outData, NoDataValue);

        if (!args.TryTransform(_reversed, out var adjustedArgs))
        {
            return;
        }

        var sourceCellCount = adjustedArgs.Raster.CellCount;
        // Sized by the mapped-back grid, whose cell count can differ from the caller's grid.
        using var owner = SharedMemoryPool<T>.Rent(sourceCellCount, out var inBuf);

        _baseRes.Resample(adjustedArgs, profileIndex, inBuf);

        // Then warp into outData
        RasterOperations.Warp(adjustedArgs.Raster, inBuf, args.Raster, outData, _reversed);
            
    }

    public void Resample(ResampleArgs args, int bandStart, int bandCount, Memory<T>[] result)
    {
        this.Resample_NaiiveLoop(args, bandStart, bandCount, result);
    }

    public void SamplePoints(Memory<Point> points, int startBandIndex, int bandCount, Memory<T>[] outData)
    {
        this.SamplePoints_NaiiveLoop(points, startBandIndex, bandCount, outData);
    }

    /// <summary>
    /// The points are mapped back into the base resampler's space; results keep the order of the
    /// points given.
    /// </summary>
    public void SamplePoints(Memory<Point> points, int bandIndex, Memory<T> outData)
    {
        var sourcePoints = _reversed.Transform(points);
        _baseRes.SamplePoints(sourcePoints, bandIndex, outData);
    }
}
