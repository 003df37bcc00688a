/*
 * Draws polylines segment by segment into a plot request. Visible segments come from a
 * segment-level spatial index, built lazily on first use and keyed by (polyline index, segment
 * index). Pens up to one pixel wide rasterize each segment as a line, while wider pens rasterize
 * each segment as a pen-wide quad. A separate polyline-level index feeds HitTest, which compares
 * point distance to a pixel tolerance, and Highlight strokes one polyline with the highlight
 * symbology.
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
    public class PolylineRenderLayer : VectorRenderLayer
    {
        /// <summary>
        /// Draws polylines held by other layers (such as topology arcs) into a plot request.
        /// </summary>
        public static Systems.IPolylineRenderer Renderer { get; set; } = new Systems.Rendering.CPUPolylineRenderer();

        private Extent _ext = Extent.NullExtent;
        private readonly IReadOnlyList<Polyline> _polylines;
        private SpatialIndex<Tuple<int, int>> _segSpIdx;
        private readonly object _spIdxLock = new object();
        /// <summary>
        /// NullExtent marks the extent as not yet computed; if the union itself comes out null,
        /// nothing is cached and it is recomputed on every read.
        /// </summary>
        public override Extent ValidExtent => _ext.IsNull() ? (_ext = Extent.Union(_polylines.Select(pl => pl.CachedExtent))) : _ext;
        
        public PolylineRenderLayer(IReadOnlyList<Polyline> polylines)
        {
            // The list is kept as given, not copied, while the cached extent and segment index are
            // never rebuilt, so later changes to it are not reflected in them.
            _polylines = polylines;
        }

        public PolylineRenderLayer(IEnumerable<Polyline> polylines)
        {
            _polylines = polylines.ToList();
        }

        public PolylineRenderLayer(IEnumerable<Segment> segments)
        {
            // Each segment becomes a two-point polyline, so every segment index in this layer's
            // segment index is 0.
            _polylines = segments.Select(seg => new Polyline(new[] {seg.A, seg.B})).ToList();
        }

        public SpatialIndex<Tuple<int, int>> EnsureGetSegmentSpatialIndex()
        {
            // Built on the first call under _spIdxLock and stored in _segSpIdx, so later calls
            // reuse the same index.
            return LazyThreadsafe<SpatialIndex<Tuple<int, int>>>.AllocateOnce(ref _segSpIdx, _spIdxLock, () => SpatialIndex.ComputeSegmentSpatialIndex(_polylines));
        }
        
        protected override bool RenderInternal(PlotRequest request)
        {
            if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
                return false;
            // Only segments the index returns for the query are drawn, as (polyline index, segment
            // index) pairs.
            List<Tuple<int, int>> viz = EnsureGetSegmentSpatialIndex().GetElements(request.RasterQuery, true);
            using var scratch = request.IntegerScratchSpace.Acquire();
            int penClr = VectorSymbology.PenColor.ToARGB();
            int[] buffer = scratch.Buffer;
            bool anyPaint = false;
            // Pens of one pixel or less use plain line rasterization; wider pens need real width
            // and go through the quad path below.
            if (VectorSymbology.PenWidth <= 1)
            {
                foreach ((int plIdx, int segIdx) in viz)
                {
                    Segment seg = _polylines[plIdx].Segments[segIdx];
                    seg.Rasterize(request.RasterQuery, (idx) =>
                    {
                        anyPaint = true;
                        buffer[idx] = penClr;
                    });
                }
            }
            else
            {
                PolygonRasterizer ply = new PolygonRasterizer(request.RasterQuery);
                // Half the pen width in map units, e.g. width 4 at cell size 2.5 gives 5 on each
                // side of the segment.
                double halfWid = VectorSymbology.PenWidth * request.RasterQuery.CellSize / 2;
                foreach ((int plIdx, int segIdx) in viz)
                {
                    Segment seg = _polylines[plIdx].Segments[segIdx];
                    Segment off = seg.Offset(halfWid);
                    Segment offl = seg.Offset(-halfWid);
                    // Corners run along one offset side and back along the other so the quad does
                    // not cross itself.
                    Polygon toPaint = new Polygon(
                        new[] {off.A, off.B, offl.B, offl.A}
                    );
                    ply.Rasterize(toPaint, idx =>
                    {
                        anyPaint = true;
                        buffer[idx] = penClr;
                    });
                }
            }

            if (anyPaint)
                request.Splat(scratch.Buffer);
            return anyPaint;
        }

        public override bool Highlight(int idx, PlotRequest request)
        {
            VectorSymbology hs = VectorSymbology.GetHighlightSymbology();
            PolygonRasterizer ply = new PolygonRasterizer(request.RasterQuery);
            double halfWid = hs.PenWidth * request.RasterQuery.CellSize / 2;
            RasterDefinition r = request.RasterQuery;
            Polyline pl = _polylines[idx];

            using var scratch = request.IntegerScratchSpace.Acquire();
            int penClr = hs.PenColor.ToARGB();
            int[] buffer = scratch.Buffer;
            bool anyPaint = false;
            // Highlight does not use the spatial index; it walks every segment of one polyline,
            // skips those outside the plot, and always uses the quad path whatever the highlight
            // pen width.
            for (int i = 0; i < pl.SegmentCount; ++i)
            {
                Segment seg = pl.Segments[i];
                if (r.Extent.Overlaps(seg.GetExtent()))
                {
                    Segment off = seg.Offset(halfWid);
                    Segment offl = seg.Offset(-halfWid);
                    Polygon toPaint = new Polygon(
                        new[] { off.A, off.B, offl.B, offl.A }
                    );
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

        public override bool HitTest(int candidateIdx, HitTestArgs args)
        {
            // Tolerance is a pixel count turned into map units, e.g. cell size 2 and a pixel count
            // of 5 give 10; the comparison is strict, so a point at exactly 10 misses.
            double tol = args.MapWindow.CellSize * HitTestPixelCount;
            Polyline p = _polylines[candidateIdx];
            return p.DistanceToPoint(args.QueryPoint) < tol;
        }

        protected override SpatialIndex<int> ComputeSpatialIndex()
        {
            Extent ext = Extent.Union(_polylines.Select(p => p.ComputeExtent()));
            // A non-finite extent cannot size the grid, so the default index is returned instead.
            if (!ext.IsFinite())
                return SpatialIndex<int>.DefaultSpatialIndex();
            // The extent is grown by 1% around its center so polylines on the outer edge still
            // fall inside the index.
            SpatialIndex<int> ret = new SpatialIndex<int>(ext.RatioAroundCenter(1.01), 4096);
            for (int i = 0; i < _polylines.Count; i++)
            {
                ret.Add(_polylines[i], i);
            }

            return ret;
        }

        private SpatialIndex<Tuple<int, int>> ComputeSegmentSpatialIndex()
        {
            return SpatialIndex.ComputeSegmentSpatialIndex(_polylines);
        }
    }
}
