/*
 * Draws a list of points as square markers in the fill colour and hit-tests them by distance.
 * Static helpers paint any indexed points at per-point sizes, with optional anti-aliased discs.
 * Rendering grows the view by the marker radius and paints each marker into the integer scratch
 * buffer, which it splats only if some cell was painted. The spatial index and the hit tests both
 * use positions in the stored list. The virtual subclass keeps the caller's list itself rather
 * than a copy.
 */
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Vectors;
using Utility;
using Utility.Extensions;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class PointRenderLayer : VectorRenderLayer
    {
        private readonly IList<Point> _points;
        private readonly Extent _ext;

        public IList<Point> Points => _points;
        /// <summary>
        /// Fixed when the layer is constructed.
        /// </summary>
        public override Extent ValidExtent => _ext;

        public PointRenderLayer(IEnumerable<Point> points)
        {
            _points = points.ToList();
            // The extent is taken from the private copy, so it matches the stored points.
            _ext = Extent.Union(_points);
        }

        /// <summary>
        /// Stores the caller's list itself, not a copy; the boolean only selects this overload and
        /// is not read.
        /// </summary>
        protected PointRenderLayer(IList<Point> points, bool mutabilityFakeArgument)
        {
            _points = points;
            _ext = Extent.Union(_points);
        }

        protected override bool RenderInternal(PlotRequest plot)
        {
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;

            using var arrHandle = plot.IntegerScratchSpace.Acquire();
            var clr = VectorSymbology.FillColor.ToARGB();
            var arr = arrHandle.Buffer;
            var anyPaint = false;
            int rows = plot.RasterQuery.Rows;
            int cols = plot.RasterQuery.Cols;
            // PointSize 5 gives 2.5, rounded away from zero to 3, so the marker is 7 by 7 cells
            // around the point's cell.
            var pointRadius = (int)System.Math.Round(VectorSymbology.PointSize / 2f, System.MidpointRounding.AwayFromZero);
            var diagCellSize = pointRadius * plot.RasterQuery.CellSize;
            // Grown by the radius in map units, so a point just outside the view still draws the
            // part of its marker that lies inside.
            var plotExt = plot.RasterQuery.Extent.Extend(diagCellSize);
            for (var i = 0; i < _points.Count; i++)
            {
                var p = _points[i];
                if (plotExt.Contains(p))
                {
                    var px = plot.RasterQuery.CellIndex2D(p);
                    for (var y = px.Y - pointRadius; y <= px.Y + pointRadius; y++)
                    {
                        if (y < 0) continue;
                        // Rows only increase in the loop, so passing the last row ends it; the
                        // column loop below does the same.
                        if (y >= rows) break;

                        for (var x = px.X - pointRadius; x <= px.X + pointRadius; x++)
                        {
                            if (x < 0) continue;
                            if (x >= cols) break;

                            arr[plot.RasterQuery.CellIndex(y, x)] = clr;
                            anyPaint = true;
                        }
                    }
                }
            }

            if (anyPaint)
                plot.Splat(arrHandle.Buffer);
            return anyPaint;
        }

        public override bool Highlight(int idx, PlotRequest req)
        {
            return false;
        }

        protected override SpatialIndex<int> ComputeSpatialIndex()
        {
            return SpatialIndex.FromPoints(_points);
        }
        public override bool HitTest(int candidateIdx, HitTestArgs args)
        {
           // The tolerance passed to CloseToXY is HitTestPixelCount cells of the map window, in
           // map units.
           return _points[candidateIdx].CloseToXY(args.QueryPoint, args.MapWindow.CellSize * HitTestPixelCount);
        }

        /// <summary>
        /// Paints each point as a marker of the symbology's point size and fill colour.
        /// </summary>
        public static bool Paint(IReadOnlyList<Point> points, VectorSymbology symbology, PlotRequest request, bool antiAliasPixels = false)
            => PaintDynamicSizing(Enumerable.Range(0, points.Count).ToList(), symbology, _ => symbology.PointSize,
                idx => points[idx], request, antiAliasPixels);

        /// <summary>
        /// Paints the points at the given indices in the symbology's fill colour, each as a marker
        /// of the size in pixels that getPixelSize gives it (0 or less skips it). Markers are
        /// squares, or with antiAliasPixels discs whose edge pixels are partly transparent.
        /// </summary>
        public static bool PaintDynamicSizing(IList<int> indices, VectorSymbology symbology, Func<int, int> getPixelSize,
            Func<int, Point> getPoint, PlotRequest request, bool antiAliasPixels = false)
        {
            var raster = request.RasterQuery;
            using var handle = request.IntegerScratchSpace.Acquire();
            var buf = handle.Buffer;
            // Held as uint so the alpha byte can be shifted out and rescaled without sign
            // extension.
            uint clr = (uint)symbology.FillColor.ToARGB();
            bool anyPaint = false;
            foreach (var idx in indices)
            {
                int size = getPixelSize(idx);
                if (size <= 0)
                    continue;
                int radius = (int)System.Math.Round(size / 2f, MidpointRounding.AwayFromZero);
                var p = getPoint(idx);
                // Each point is checked against the view grown by its own radius, so larger
                // markers reach in from further away.
                if (!raster.Extent.Extend(radius * raster.CellSize).Contains(p))
                    continue;
                var px = raster.CellIndex2D(p);
                for (int y = px.Y - radius; y <= px.Y + radius; y++)
                {
                    // Skips with continue rather than break, so every in-range cell of the square
                    // is still visited.
                    if (y < 0 || y >= raster.Rows)
                        continue;
                    for (int x = px.X - radius; x <= px.X + radius; x++)
                    {
                        if (x < 0 || x >= raster.Cols)
                            continue;
                        uint c = clr;
                        if (antiAliasPixels)
                        {
                            double d = System.Math.Sqrt((x - px.X) * (x - px.X) + (y - px.Y) * (y - px.Y));
                            // Coverage drops from 1 to 0 across the disc edge at size / 2 + 0.5
                            // cells. With size 5 the edge is at 3; the pixel at (2, 1) from the
                            // centre lies 2.236 away, so cover is 0.764 and an alpha of 255
                            // becomes 195. The corner pixels, 4.24 away, are skipped.
                            double cover = System.Math.Clamp(size / 2d + 0.5 - d, 0, 1);
                            if (cover <= 0)
                                continue;
                            // Keeps the RGB bits and replaces the alpha byte with the original
                            // alpha scaled by cover.
                            c = (clr & 0x00FFFFFF) | ((uint)System.Math.Round((clr >> 24) * cover) << 24);
                        }
                        buf[raster.CellIndex(y, x)] = (int)c;
                        anyPaint = true;
                    }
                }
            }
            if (anyPaint)
                request.Splat(buf);
            return anyPaint;
        }

        /// <summary>
        /// True when point fid of the points lies in or on the extent.
        /// </summary>
        public static bool HitTest<T>(T points, int fid, Extent extent) where T : IReadOnlyList<Point>
            => extent.ContainsOrTouches(points[fid]);
    }

    public class VirtualPointRenderLayer : PointRenderLayer
    {
        /// <summary>
        /// Hands the list to the base constructor that keeps it without copying.
        /// </summary>
        public VirtualPointRenderLayer(IList<Point> points) : base(points, true) { }
    }
}
