/*
 * Adds a raster definition to the transformed resampler. It uses the wrapped grid, carried through
 * the spatial transformer when one is set. Whole-profile reads run the transformed Resample over
 * that grid.
 */
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Returns a raster where the underlying data are transformed by the given SpatialTransformer
    /// and IValueTransformer
    /// </summary>
    internal class TransformedTimeSeriesRasterizer : TransformedTimeSeriesResampler, ITimeSeriesRaster<float>
    {
        private readonly ITimeSeriesRaster<float> _rasterizer;

        public RasterDefinition RasterDefinition
        {
            get
            {
                // Without a spatial transformer the grid is returned unchanged, matching how the
                // base class treats ValidExtent.
                if (_spatialTransformer != null)
                {
                    return _rasterizer.RasterDefinition.Transform(_spatialTransformer);
                }
                return _rasterizer.RasterDefinition;
            }
        }

        public TransformedTimeSeriesRasterizer(ITimeSeriesRaster<float> rasterizer, ISpatialTransformer spatialTransformer,
            IValueTransformer<float> valueTransformer)
        : base(rasterizer, spatialTransformer, valueTransformer)
        {
            _rasterizer = rasterizer;
        }

        public void GetProfile(int profileIndex, ref float[] outData)
        {
            // Reads by the profile's time, so the base class warps and value-transforms the result
            // as for any timed request.
            var args = new ResampleArgs(this.RasterDefinition);
            this.Resample(args, this.Times[profileIndex], ref outData);
        }
    }
}
