namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;
using System;
using SciChart.Drawing.Common;
using SciChart.Drawing.HighSpeedRasterizer;

/// <summary>
/// Static class to convert between render qualities and the corresponding SciChart IRenderSurface
/// </summary>
public static class RenderQualityConverter
{
    /// <summary>
    /// Converts a RenderQuality into its corresponding IRenderSurface for drawing
    /// </summary>
    /// <param name="quality">The RenderQuality to be converted</param>
    /// <returns>Returns the new IRenderSurface</returns>
    public static IRenderSurface Convert(Core.RenderQuality quality)
    {
        IRenderSurface surface;
        // Only FAST_QUALITY has a surface. Every other value logs a message and falls back to the
        // fast surface, so the method never returns null.
        if (quality == Core.RenderQuality.FAST_QUALITY)
        {
            surface = new HighSpeedRenderSurface();
        }
        else
        {
            Console.WriteLine("Unsupported Render Quality: " + quality.ToString() + Environment.NewLine + "Defaulting to FAST_QUALITY");
            // The recursion ends at once because FAST_QUALITY takes the first branch.
            return Convert(Core.RenderQuality.FAST_QUALITY);
        }

        return surface;
    }
}
