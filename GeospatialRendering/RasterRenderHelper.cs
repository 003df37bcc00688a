/*
 * Turns a float resampler into pixels on a plot request. The values are resampled into a pooled
 * buffer, and ownership of that buffer goes to the plot. The values are then coloured: a surface
 * fill, or failing that a flat white mask of data cells, followed by a hillshade layer when
 * enabled. Each colour pass is rented, splatted onto the plot and returned to the pool.
 */
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Logging;
using Utility.Memory;

namespace Geospatial.Rendering;

#pragma warning disable
public static class RasterRenderHelper
{
   private static readonly Microsoft.Extensions.Logging.ILogger _logger = LogHelper.GetLogger("RasterRenderHelper");

   public static bool DefaultRenderImplementation(IRenderLayer instance, PlotRequest plot, IResample<float> resampler,
      RasterSymbology symbology)
   {
      // Missing inputs, or no overlap with the resampler's extent, yield false with nothing drawn.
      if (resampler == null || plot == null || symbology == null)
         return false;

      if (!plot.RasterQuery.Overlaps(resampler.ValidExtent))
      {
         // nothing to render
         return false;
      }


      RasterDefinition rdef = plot.RasterQuery;
      int totalCt = rdef.CellCount;

      // Rented without clearing, since the resampler writes the values into it.
      var fv_own = SharedMemoryPool<float>.RentNoFill(totalCt, out var fv_mem);
      resampler.Resample(symbology.AsResampleArgs(rdef, true), fv_mem);

      // On cancel the buffer is still ours, so it is released here before leaving.
      if (plot.Reporter.CancelRequested)
      {
         fv_own.Dispose();
         return false;
      }
      // From here the plot owns the buffer; fv_mem is still read by Render just below.
      plot.SetRasterData_TransferOwnership(instance, fv_own);

      // A resampler without a nodata value is treated as using 0.
      Render(fv_mem, plot, symbology, resampler.NoDataValue ?? 0);

      return true;
   }

   /// <summary>
   /// Direct callers get -9999 as nodata unless they pass one.
   /// </summary>
   public static void Render(Memory<float> values, PlotRequest plot, RasterSymbology symbology, float NDV = -9999)
   {
      RasterDefinition rdef = plot.RasterQuery;
      int totalCt = rdef.CellCount;
      var rs = symbology;
      var hs = symbology.HillshadeProperties;

      // Surface fill takes priority; the white mask is used only when fill is off and hillshade
      // on.
      if (symbology.IsSurfaceFillEnabled)
      {
         // Zero-filled, since the fill leaves nodata cells as they are.
         var argb_own = SharedMemoryPool<int>.Rent(totalCt, out var argb_mem);
         try
         {
            rs.SurfaceFill.ParallelPaint(NDV, values, argb_mem);
            plot.Splat(argb_mem);
         }
         finally
         {
            argb_own?.Dispose();
         }
      }
      else if (hs.IsEnabled)
      {
         var out_own = SharedMemoryPool<int>.Rent(totalCt, out var out_mem);
         try
         {
            unsafe
            {
               // Bytes 255,255,255,alpha read as a little-endian int give white with that alpha,
               // e.g. alpha 200 → 0xC8FFFFFF.
               byte* col = stackalloc byte[4];
               col[0] = 255;
               col[1] = 255;
               col[2] = 255;
               col[3] = rs.SurfaceFill.Alpha;
               int colARGB = *(int*)col;
               // Every cell not equal to NDV gets that white colour; nodata cells stay zero from
               // the cleared rental.
               Utility.Buffers.ArraySetIfNotEqual(values, NDV, out_mem, colARGB);
               plot.Splat(out_mem);
            }
         }
         finally
         {
            out_own?.Dispose();
         }
      }
      else
      {
         // With neither enabled nothing is drawn, since the hillshade pass below is skipped too.
         _logger.LogDebug("Render method with no surface fill or hillshade enabled - error?");
      }

      // render hillshade. 
      if (hs.IsEnabled)
      {
         // Rented without clearing; the hillshade writes its output here.
         var out_own = SharedMemoryPool<int>.RentNoFill(totalCt, out var out_mem);

         try
         {
            // Shade alpha is 128 scaled by the fill alpha: alpha 255 gives 128, alpha 200 gives
            // 128×200/255 ≈ 100.
            HillshadeOperations.ComputeHillShadeUnsafe(rdef, values, (byte)(128 * (rs.SurfaceFill.Alpha / 255.0)),
               hs.Zenith,
               hs.Azimuth, hs.ZFactor, NDV, out_mem,
               ParallelizationIntent.Surfacing);
            // Splatted after the colour pass, so the shading lies over it.
            plot.Splat(out_mem);
         }
         finally
         {
            out_own?.Dispose();
         }
      }
   }

}
