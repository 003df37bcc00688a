/*
 * Resamples a float raster onto the plot's grid, optionally smoothing it with a box convolution,
 * and hands the values to the plot with SetRasterData. It then paints surface fill colors,
 * hillshade, or both, each into its own integer scratch buffer that is splatted in that order.
 * RasterSymbology decides the interpolation mode, the smoothing radius and the hillshade settings.
 */
using System;
using Geospatial.Rasters;
using Geospatial.Rasters.Convolution;
using Utility;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class RasterRenderLayer : RenderLayer, IRasterRenderLayer
    {
        private readonly IResample<float> _raster;

        public override Vectors.Extent ValidExtent => _raster.ValidExtent;
        public RasterSymbology RasterSymbology { get; set; } = RasterSymbology.DefaultRasterSymbology();

        public RasterRenderLayer(IResample<float> raster)
        {
            // A null raster is rejected here, so _raster is set once construction succeeds.
            _raster = raster ?? throw new ArgumentNullException(nameof(raster));
            Name = nameof(RasterRenderLayer);
        }
        public RasterRenderLayer(IResample<float> raster, RasterSymbology symbology)
        {
            _raster = raster ?? throw new ArgumentNullException(nameof(raster));
            RasterSymbology = symbology;
            Name = nameof(RasterRenderLayer);
        }

        protected override bool RenderInternal(PlotRequest plot)
        {
            // RasterSymbology has a public setter and may have been set to null, so it is checked
            // on each render.
            if (_raster == null || plot == null || RasterSymbology == null)
                return false;

            if (!plot.RasterQuery.Overlaps(_raster.ValidExtent))
                return false;

            RasterDefinition rd = plot.RasterQuery;
            using var scratch = plot.DataScratchSpace.Acquire();
            float[] paintData = scratch.Buffer;
            if(RasterSymbology.InterpolationMode == InterpolationMode.Smooth)
            {
                // The smoothing radius is turned from map units into pixels; 25 at cell size 10
                // gives 2.5, which Math.Round rounds to even, so r is 2.
                int r = (int)Math.Round(RasterSymbology.SmoothingRadius / rd.CellSize);
                if(r > 0)
                {
                    // The pixel radius is capped at ConvolutionMaxRadiusPixels.
                    if (r > RasterOperations.ConvolutionMaxRadiusPixels)
                        r = RasterOperations.ConvolutionMaxRadiusPixels;

                    // do a smoothing spline convolution
                    float[] scratchRaster = null;
                    // The grid is grown by r cells on each side so the convolution near the plot's
                    // edges sees real neighbours; pr is the full range shrunk by r, which is the
                    // plot's own area inside the bigger grid.
                    RasterDefinition bigger = rd.ExtendRaster(r);
                    PixelRange pr = bigger.FullRange().Buffer(-r);
                    _raster.Resample(new ResampleArgs(bigger, InterpolationMode.Linear), ref scratchRaster);
                    scratchRaster = Convolution.ConvolveBoxSAT_NoDataAware(scratchRaster, bigger, r, 1, 0);

                    // Only the inner range pr is copied back into the plot-sized buffer, dropping
                    // the padding.
                    RasterOperations.CopyTo(bigger, scratchRaster, pr, rd, paintData);
                }
                else
                {
                    // A radius that rounds to 0 pixels cannot smooth anything, so plain linear
                    // resampling is used.
                    _raster.Resample(new ResampleArgs(rd, InterpolationMode.Linear), ref paintData);
                }
            }
            else
            {
                _raster.Resample(RasterSymbology.AsResampleArgs(rd), ref paintData);
            }
            // The plot receives the values after any smoothing, the same ones the fill and
            // hillshade use below.
            plot.SetRasterData(this, paintData);
            HillshadeProperties h = RasterSymbology.HillshadeProperties;
            // Fill is painted unless hillshade is enabled and set to override it: hillshade off
            // gives fill only, on without override gives fill then hillshade, on with override
            // gives hillshade only.
            if(!h.IsEnabled || !h.OverrideSurfaceFillPaint)
            {
                using (var paintSpace = plot.IntegerScratchSpace.Acquire())
                {
                    RasterSymbology.SurfaceFill.ParallelPaint(-9999f, paintData, paintSpace.Buffer);
                    plot.Splat(paintSpace.Buffer);
                }
            }

            if (h.IsEnabled)
            {
                using (var paintSpace = plot.IntegerScratchSpace.Acquire())
                {
                    HillshadeOperations.ComputeHillShadeUnsafe(rd, paintData, 128, h.Zenith, h.Azimuth, h.ZFactor,
                        paintSpace.Buffer);
                    plot.Splat(paintSpace.Buffer);
                }
            }

            // True is returned once the raster overlaps the plot, whatever the paint steps
            // produced.
            return true;
        }
    }
}
