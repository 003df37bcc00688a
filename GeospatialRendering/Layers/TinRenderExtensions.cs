/*
 * Windows-only debugging views for a TIN. The TIN is rendered into a raster of about nPx cells
 * over its full or a given extent, and the result is shown. The point view zooms to the triangles
 * that surround one vertex.
 */
using System.Runtime.Versioning;
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers;

public static class TinRenderExtensions
{
    [SupportedOSPlatform("windows")]
    public static void DebugView(this Tin tin, int nPx = 1024 * 1024, Extent? constrainedExt = null)
    {
        // Defaults to the extent of all points; a supplied extent replaces it.
        Extent ext = ((PointCollection)tin).Extent;
        if (constrainedExt.HasValue)
            ext = constrainedExt.Value;

        // The raster is sized from nPx, by default 1024×1024 = 1,048,576 cells.
        var rdef = RasterDefinition.ComputeBoundingRaster(ext, nPx);
        var rl = new TinRenderLayer(tin);
        using var pr = new PlotRequest(rdef);
        rl.Render(pr);
        pr.DebugView();
    }

    [SupportedOSPlatform("windows")]
    public static void DebugViewPoint(this Tin tin, int pointIndex, int nPx = 1024 * 1024)
    {
        Point pt = ((PointCollection)tin).Points[pointIndex];
        // Search starts at triangle 0; the ref argument is updated to the triangle found for the
        // point.
        int triIdx = 0;
        tin.FindTriangleAndNearestPointIndex(pt, ref triIdx, out _);
        // Collects the triangles around the vertex counter-clockwise, starting from the one just
        // found.
        List<int> triIndices = tin.TrianglesAroundPointCCW(pointIndex, triIdx, null);
        var triangles = triIndices.Select(tt => tin.Triangles[tt]).ToList();
        // The union of those triangles becomes the zoomed view extent.
        var ext = Extent.Union(triangles);
        tin.DebugView(nPx, ext);
    }
}
