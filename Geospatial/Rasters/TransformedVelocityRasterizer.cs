/*
 * Adds a raster definition to the transformed velocity resampler: the wrapped velocity
 * rasterizer's grid, carried through the spatial transformer.
 */
using Geospatial.Transformers;
using Geospatial.Vectors;
using Utility;
using Utility.Units;

namespace Geospatial.Rasters
{
    internal class TransformedVelocityRasterizer : TransformedVelocityResampler, IVelocityRasterizer<float>
    {
        private readonly IVelocityRasterizer<float> _rasterizer;

        /// <summary>
        /// The grid is passed through _transformer on every read, with no branch for a missing
        /// transformer as in the scalar rasterizer.
        /// </summary>
        public RasterDefinition RasterDefinition => _rasterizer.RasterDefinition.Transform(_transformer);

        public TransformedVelocityRasterizer(IVelocityRasterizer<float> rasterizer, ISpatialTransformer transformer, VelocityTransformOptions opts,
            IValueTransformer<float> magnitudeTransformer,
            IValueTransformer<float> directionTransformer)
            : base(rasterizer, transformer, opts,
                  magnitudeTransformer, directionTransformer)
        {
            _rasterizer = rasterizer;
        }
    }
}
