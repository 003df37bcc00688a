/*
 * Draws byte imagery as RGB by resampling a banded raster or a multi-band resampler onto the
 * request's grid and splatting the bands. Each constructor sets only one of the two sources, and
 * rendering uses the resampler first when it is set.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class ImageRenderLayer : RenderLayer
    {
        private readonly IBandedRaster<byte> _raster;
        public override Extent ValidExtent { get; }

        public ImageRenderLayer(IBandedRaster<byte> raster)
        {
            ValidExtent = raster.ValidExtent;
            _raster = raster;
        }

        /// <summary>
        /// An image drawn from the first three bands (red, green, blue) of a multi-band resampler.
        /// </summary>
        private readonly IMultiBandResampler<byte> _resampler;

        public ImageRenderLayer(IMultiBandResampler<byte> resampler)
        {
            ValidExtent = resampler.ValidExtent;
            _resampler = resampler;
        }

        protected override bool RenderInternal(PlotRequest request)
        {
            if (!request.RasterQuery.Extent.Overlaps(ValidExtent))
                return false;

            if (_resampler != null)
            {
                // At least three bands are needed, and only the first three are read, as red,
                // green and blue.
                if (_resampler.ProfileCount < 3)
                    return false;
                int n = request.RasterQuery.CellCount;
                var bands = new Memory<byte>[] { new byte[n], new byte[n], new byte[n] };
                // Resamples bands 0 to 2 (start 0, count 3) into three buffers of one byte per
                // cell of the query.
                _resampler.Resample(new ResampleArgs(request.RasterQuery), 0, 3, bands);
                // Copies the three band buffers into one band-by-cell array, the shape passed to
                // Splat: entry [b, i] is band b at cell i.
                var rgb = new byte[3, n];
                for (int b = 0; b < 3; b++)
                {
                    var span = bands[b].Span;
                    for (int i = 0; i < n; i++)
                        rgb[b, i] = span[i];
                }
                request.Splat(rgb);
                return true;
            }

            var data = new byte[_raster.ProfileCount, request.RasterQuery.CellCount];
            var resampleArgs = new ResampleArgs(request.RasterQuery);
            // A three-band raster is resampled straight into the band-by-cell array and splatted.
            if (_raster.ProfileCount == 3)
            {
                _raster.Resample(resampleArgs, ref data);
                request.Splat(data);
                return true;
            }
            if (_raster.ProfileCount == 4)
            {
                _raster.Resample(resampleArgs, ref data);
                throw new System.NotImplementedException();
            }

            return false;
        }
    }
}
