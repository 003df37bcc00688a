/*
 * Adds a raster definition to the value-transforming accumulated resampler. The base class does
 * all sampling and transforming, and this class takes the definition from the wrapped rasterizer.
 */
namespace Geospatial.Rasters
{
    using Geospatial.Transformers;
    using Utility.Units;

    internal class AccumulatedRasterizerValueTransformed<T> : AccumulatedResamplerValueTransformed<T>, IAccumulatedRasterizer<T>
        where T : struct
    {
        /// <summary>
        /// This is the same object the base holds, kept here under its rasterizer type so that
        /// RasterDefinition can be reached.
        /// </summary>
        private readonly IAccumulatedRasterizer<T> _rasterizer;
        
        public RasterDefinition RasterDefinition => _rasterizer.RasterDefinition;

        public AccumulatedRasterizerValueTransformed(IAccumulatedRasterizer<T> rasterizer, IValueTransformer<T> transformer, Time newTimeUnits)
            : base(rasterizer, transformer, newTimeUnits)
        {
            _rasterizer = rasterizer;
        }
    }
}
