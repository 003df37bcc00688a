/*
 * Factory methods that turn meshes, polygons, points, TINs and float or time-series resamplers
 * into render layers. Each method returns null for null input. Apart from the resampler methods,
 * each layer gets fixed colours, pen widths or point sizes set here. The two resampler methods
 * instead take their fill from the caller.
 */
using System.Windows.Media;
using Geospatial.Rasters;
using Geospatial.Vectors; 

namespace Geospatial.Rendering.Layers;

/// <summary>
/// Convenience methods for wrapping common types, like resample layers, meshes, and bins
/// in render layer wrappers.
/// </summary>
public static class RenderLayers
{
    /// <summary>
    /// Combines a translucent filled perimeter with black one-pixel outlines of every face into one
    /// layer collection.
    /// </summary>
    public static IRenderLayer? From(Mesh mesh) {
        if (mesh == null)
            return null;
        var rl1 = new PolygonRenderLayer(new[] {mesh.Perimeter});
        // Alpha 75 of 255 leaves the green fill about 29% opaque.
        rl1.VectorSymbology.FillColor = Color.FromArgb(75,0,255,0);
        // One polyline per face index from 0 to FaceCount-1.
        var rl2 = new PolylineRenderLayer(Enumerable.Range(0,mesh.FaceCount).Select(
                    idx => {
                        return mesh.FacePolyline(idx);
                    }));
        rl2.VectorSymbology.PenWidth = 1; 
        rl2.VectorSymbology.PenColor = Colors.Black;
        var rlc = new RenderLayerCollection(rl1, rl2);
        return rlc;
    }

    public static PolygonRenderLayer? From(Polygon pgon, bool fill)
    {
        if (pgon == null)
            return null;

        var rl = new PolygonRenderLayer(new[] { pgon });
        // Fill is up to the caller; the perimeter is always drawn.
        rl.RenderFill = fill;
        rl.RenderPerimeter = true;
        rl.VectorSymbology.FillColor = Color.FromArgb(75,50,255,0);
        rl.VectorSymbology.PenWidth = 1; 
        rl.VectorSymbology.PenColor = Colors.Black;
        return rl; 

    }

    /// <summary>
    /// Points are drawn as black markers of size 5.
    /// </summary>
    public static PointRenderLayer? From(IList<Geospatial.Vectors.Point> points)
    {
        if (points == null)
            return null;

        var rl = new PointRenderLayer(points);
        rl.VectorSymbology.PointSize = 5;
        rl.VectorSymbology.FillColor = Colors.Black;
        return rl;
    }

    public static TinRenderLayer? From(Tin tin)
    {
        if (tin == null)
            return null;
        var rl = new TinRenderLayer(tin);
        rl.VectorSymbology.PenColor = Colors.Red;
        rl.VectorSymbology.PointSize = 5;
        rl.VectorSymbology.FillColor = Colors.Black;

        return rl;
    }

    public static RenderLayer? From(IResample<float> resampler, InterpolatedSurfaceFill sfIll)
    {
        if (resampler is null)
            return null;
        // The raster symbology is built from the caller's surface fill.
        return new RasterRenderLayer(resampler, new RasterSymbology(sfIll));
    }

    public static TimeSeriesRenderLayer? From(ITimeSeriesResampler<float> resampler, InterpolatedSurfaceFill sFill)
    {
        if (resampler is null) return null;

        return new TimeSeriesRenderLayer(resampler, new RasterSymbology(sFill));

    }

}
