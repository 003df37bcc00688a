/*
 * Paints a list of polygons into a plot request. Fills are rasterized span by span into an integer
 * scratch buffer and splatted once. Perimeters are handed to a PolylineRenderLayer built from the
 * same polygons. The union of polygon extents is computed once at construction and used to skip
 * plots that miss it. Highlight fills one polygon and strokes its edges with the highlight
 * symbology, and HitTest uses point containment on a polygon picked by index.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Rasterizers;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class PolygonRenderLayer : VectorRenderLayer
    {
        private readonly List<Polygon> _polygons;
        public IReadOnlyList<Polygon> Polygons => _polygons;
        public override Extent ValidExtent { get; }
        public bool RenderFill { get; set; } = true;
        public bool RenderPerimeter { get; set; } = true;
        private readonly PolylineRenderLayer _perimeterRenderLayer;
        public PolygonRenderLayer(IEnumerable<Polygon> polygons)
        {
            // Only this list is a materialized copy; the perimeter layer and the extent union
            // below each enumerate the input sequence again.
            _polygons = polygons.ToList();
            _perimeterRenderLayer = new PolylineRenderLayer(polygons);
            ValidExtent = Extent.Union(polygons.Select(p => p.ComputeExtent()));
        }

        protected override bool RenderInternal(PlotRequest plot)
        {
            // If the plot misses every polygon, false is returned so the caller knows nothing was
            // painted.
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;
            bool anyPaint = false;
            // Non-short-circuit |= lets the perimeter stage run even when the fill already
            // painted.
            if (RenderFill)
                anyPaint |= RenderInternalFill(plot);
            if (RenderPerimeter)
                anyPaint |= RenderInternalPerimeter(plot);
            return anyPaint;
        }

        private bool RenderInternalFill(PlotRequest plot)
        {
            using var scratch = plot.IntegerScratchSpace.Acquire();
            int fillClr = VectorSymbology.FillColor.ToARGB();
            var ply = new PolygonRasterizer(plot.RasterQuery);
            var output = scratch.Buffer;
            // One row of the fill color, reused as the copy source for every span, so no span has
            // to be filled pixel by pixel.
            var scanlineColor = new int[plot.RasterQuery.Cols];
            scanlineColor.ArraySetAll(fillClr);
            bool anyPaint = false;
            // Every span writes the same color, so the order of the polygons does not change the
            // output.
            for (int i = _polygons.Count - 1; i >= 0; --i)
            {
                Polygon p = _polygons[i];
                ply.Rasterize(p, (row, startC, stopC) =>
                {
                    anyPaint = true;
                    // The flat cell index is row times Cols plus startC, and BlockCopy counts
                    // bytes, so both offset and length are times 4; with Cols 100, row 2 and span
                    // 5..9 the copy starts at cell 205 (byte 820) and moves 5 ints (20 bytes),
                    // stopC being inclusive.
                    var start = row * plot.RasterQuery.Cols + startC;
                    Buffer.BlockCopy(scanlineColor, 0, output, start * 4, (stopC - startC + 1) * 4);
                });
            }
            // The scratch buffer is splatted only when some span was written.
            if (anyPaint)
                plot.Splat(scratch.Buffer);
            return anyPaint;
        }

        public override bool Highlight(int idx, PlotRequest request)
        {
            VectorSymbology hs = VectorSymbology.GetHighlightSymbology();
            PolygonRasterizer ply = new PolygonRasterizer(request.RasterQuery);
            // Pen width is in pixels, so it is scaled by cell size into map units and halved for
            // each side; width 3 at cell size 10 gives 15.
            double halfWid = hs.PenWidth * request.RasterQuery.CellSize / 2;
            RasterDefinition r = request.RasterQuery;

            using var scratch = request.IntegerScratchSpace.Acquire();
            int penClr = hs.PenColor.ToARGB();
            int[] buffer = scratch.Buffer;
            bool anyPaint = false;
            int fillClr = hs.FillColor.ToARGB();
            Polygon p = _polygons[idx];
            // The fill is rasterized first, so the edge strokes drawn after it overwrite fill
            // pixels along the border.
            ply.Rasterize(p, px =>
            {
                anyPaint = true;
                buffer[px] = fillClr;
            });
            for (int i = 0; i < p.SegmentCount; ++i)
            {
                Segment seg = p.Segments[i];
                // Edges whose extent misses the plot are skipped before any offsetting or
                // rasterizing.
                if (r.Extent.Overlaps(seg.GetExtent()))
                {
                    Segment off = seg.Offset(halfWid);
                    Segment offl = seg.Offset(-halfWid);
                    // The four corners go out along one offset side and back along the other,
                    // giving a non-crossing quad as wide as the pen.
                    Polygon toPaint = new Polygon(new[] {off.A, off.B, offl.B, offl.A});
                    ply.Rasterize(toPaint, px =>
                    {
                        anyPaint = true;
                        buffer[px] = penClr;
                    });
                }
            }

            if (anyPaint)
                request.Splat(buffer);
            return anyPaint;
        }

        private bool RenderInternalPerimeter(PlotRequest plot)
        {
            return _perimeterRenderLayer.Render(plot);
        }

        protected override SpatialIndex<int> ComputeSpatialIndex() => SpatialIndex.FromPolygons(_polygons);

        public override bool HitTest(int candidateIdx, HitTestArgs args)
        {
            Point p = args.QueryPoint;
            Polygon poly = _polygons[candidateIdx];
            // candidateIdx indexes _polygons, the same order the spatial index is built from.
            return poly.Contains(p);
        }
    }
}
