using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    /// <summary>
    /// Draws a byte raster with one band per colour channel; only three-band rasters are drawn.
    /// </summary>
    public class ImageRenderLayer : RenderLayer
    {
        private readonly IBandedRaster<byte> _raster;
        public override Extent ValidExtent { get; }

        public ImageRenderLayer(IBandedRaster<byte> raster)
        {
            ValidExtent = raster.ValidExtent;
            _raster = raster;
        }

        protected override bool RenderInternal(PlotRequest request)
        {
            if (!request.RasterQuery.Extent.Overlaps(ValidExtent))
                return false;

            // One row per band and one column per output cell.
            var data = new byte[_raster.ProfileCount, request.RasterQuery.CellCount];
            var resampleArgs = new ResampleArgs(request.RasterQuery);
            if (_raster.ProfileCount == 3)
            {
                _raster.Resample(resampleArgs, ref data);
                request.Splat(data);
                return true;
            }
            // Four-band rasters are resampled, then this throws.
            if (_raster.ProfileCount == 4)
            {
                _raster.Resample(resampleArgs, ref data);
                throw new System.NotImplementedException();
            }

            return false;
        }
    }
}
