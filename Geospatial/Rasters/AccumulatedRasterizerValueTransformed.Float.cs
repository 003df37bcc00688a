/*
 * Wraps a float accumulated rasterizer: the rasterizer, a value converter and new time units go to
 * the resampler base, and RasterDefinition is forwarded to the wrapped rasterizer.
 */
using Geospatial.Rasters;
using System.Numerics;

namespace Geospatial.Rasters;

internal class AccumulatedRasterizerValueTransformed
    : AccumulatedResamplerValueTransformed, IAccumulatedRasterizer<float>
{
    /// <summary>
    /// Kept under the rasterizer type so RasterDefinition can be forwarded.
    /// </summary>
    private readonly IAccumulatedRasterizer<float> _rasterizer;
    public RasterDefinition RasterDefinition => _rasterizer.RasterDefinition;

    public AccumulatedRasterizerValueTransformed(
        IAccumulatedRasterizer<float> rasterizer,
        ConverterDelegates.ConvertInPlaceNDV<float> transformer,
        Utility.Units.Time newTimeUnits)
        : base(rasterizer, transformer, newTimeUnits)
    {
        _rasterizer = rasterizer;
    }
}
