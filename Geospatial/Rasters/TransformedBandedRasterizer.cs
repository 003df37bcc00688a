/*
 * Adds a raster definition and pixel-range reads to the transformed banded resampler. The
 * definition is the base raster's definition carried through the transformer, and GetRange
 * resamples the sub-grid covering the range, so every read takes the reverse-transform and warp
 * path.
 */
using Geospatial.Analyzation;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility.Logging;

namespace Geospatial.Rasters;


internal class TransformedBandedRasterizer<T>(IMultiBandRaster<T> baseRes, ISpatialTransformer transformer)
    : TransformedBandedResampler<T>(baseRes, transformer), IMultiBandRaster<T>
    where T : unmanaged, IEquatable<T>
{
    private readonly IMultiBandRaster<T> _baseRes = baseRes;

    public RasterDefinition RasterDefinition { get; } = baseRes.RasterDefinition.Transform(transformer);

    public void GetRange(PixelRange range, int bandIndex, Memory<T> outData)
    {
        Resample(new ResampleArgs(RasterDefinition.GetSubRaster(range)), bandIndex, outData);
    }
}
