/*
 * Wraps a single-band resampler and gates whole-tile requests by an extent given at construction,
 * not by the wrapped resampler's own extent. Requests that miss that extent get a buffer of
 * no-data, and point sampling is forwarded without any extent check.
 */
using Geospatial.Vectors;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Rasters;
internal class ClippedResampler<T> : IResample<T> where T : unmanaged, IEquatable<T>
{
    private static readonly ILogger _logger = LogHelper.GetLogger(nameof(ClippedResampler<T>));

    private readonly IResample<T> _res;

    public Extent ValidExtent { get; }

    public T? NoDataValue => _res.NoDataValue;

    /// <summary>
    /// Null when the wrapped resampler doesn't implement IRasterDefinition.
    /// </summary>
    public RasterDefinition RasterDefinition => (_res as IRasterDefinition)?.RasterDefinition;

    public ClippedResampler(IResample<T> res, Extent newExt)
    {
        _res = res;
        ValidExtent = newExt;
    }

    public void Resample(ResampleArgs args, Memory<T> outData)
    {
        // Is the request roughly contained in our valid extent
        // if not, just fill the data at the end
        if (!ValidExtent.Overlaps(args.Raster.Extent))
        {
            args.EnsureBuffer(outData, NoDataValue);
            return;
        }

        // A request lying only partly inside the extent falls through to the warning below and is
        // resampled in full from the source, so cells outside the extent are not masked.
        if (ValidExtent.ContainsOrEquals(args.Raster.Extent))
        {
            _res.Resample(args, outData);
            return;
        }

        LogHelper.LogOnce(_logger, LogLevel.Warning, "Clipped resample not implemented for partially included tiles - sampling all source material.");

        _res.Resample(args, outData);
    }

    public void SamplePoints(Memory<Point> points, Memory<T> outData, SamplingParams sampleParams = default)
    {
        _res.SamplePoints(points, outData, sampleParams);
    }
}
