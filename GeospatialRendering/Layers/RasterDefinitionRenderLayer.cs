/*
 * Draws the cell grid lines of one or more raster definitions over the plot. For each raster, the
 * visible block of cells is found and horizontal and vertical lines are drawn along its cell
 * edges, but only with a pen of at most one pixel and only where the raster's cells appear large
 * enough on screen. The lines go into an integer scratch buffer that is splatted once. HitTest
 * uses raster extent containment, and Highlight paints nothing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class RasterDefinitionRenderLayer : VectorRenderLayer
    {
        private IList<RasterDefinition> _rasterDefs;
        /// <summary>
        /// Recomputed from all raster extents on every read; nothing is cached.
        /// </summary>
        public override Extent ValidExtent => Extent.Union(_rasterDefs.Select(r => r.Extent));

        public double PixelsPerCellRenderCutoff { get; set; } = 5;

        public RasterDefinitionRenderLayer(RasterDefinition raster)
        {
            _rasterDefs = new List<RasterDefinition>();
            _rasterDefs.Add(raster);
        }
        public RasterDefinitionRenderLayer(IList<RasterDefinition> rasters)
        {
            // The list is copied, so later changes to the caller's list do not reach this layer.
            _rasterDefs = rasters.ToList();
        }
        protected override bool RenderInternal(PlotRequest request)
        {
            if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
                return false;
            // Every raster definition is visited; there is no spatial index filter here, only the
            // per-raster range check below.
            IEnumerable<int> viz = Enumerable.Range(0, _rasterDefs.Count);
            using var scratch = request.IntegerScratchSpace.Acquire();
            int penClr = VectorSymbology.PenColor.ToARGB();
            int[] buffer = scratch.Buffer;
            bool anyPaint = false;
            if (VectorSymbology.PenWidth <= 1)
            {
                foreach (int rasIdx in viz)
                {
                    RasterDefinition r = _rasterDefs[rasIdx];
                    PixelRange range = r.GetPixelRange(request.RasterQuery.Extent);
                    // The ratio is how many plot pixels one raster cell spans; 30 m cells on 10 m
                    // pixels give 3, at or below the default cutoff of 5, so the grid is skipped,
                    // while 60 m cells give 6 and are drawn.
                    if (range.IsNull() || r.CellSize / request.RasterQuery.CellSize <= PixelsPerCellRenderCutoff)
                        continue;

                    // Bounds of the visible cell block: left edge of its first column, right edge
                    // of its last, and, since CellMaxY of MinRow is the top, y falls as the row
                    // number grows.
                    double minX = r.CellMinX(range.MinCol);
                    double maxX = r.CellMaxX(range.MaxCol);
                    double maxY = r.CellMaxY(range.MinRow);
                    double minY = r.CellMinY(range.MaxRow);

                    // n rows need n+1 lines, so the loop goes one past MaxRow and takes the top of
                    // that row as the bottom border; rows 3..5 give lines at the tops of rows 3,
                    // 4, 5 and 6.
                    for (int row = range.MinRow; row <= range.MaxRow + 1; ++row)
                    {
                        double y = r.CellMaxY(row);
                        Segment seg = new Segment(new Point(minX, y), new Point(maxX, y));
                        seg.Rasterize(request.RasterQuery, (idx) =>
                        {
                            anyPaint = true;
                            buffer[idx] = penClr;
                        });
                    }

                    // Same for columns: the left edge of MaxCol+1 serves as the right border of
                    // the block.
                    for (int col = range.MinCol; col <= range.MaxCol + 1; ++col)
                    {
                        double x = r.CellMinX(col);
                        Segment seg = new Segment(new Point(x, maxY), new Point(x, minY));
                        seg.Rasterize(request.RasterQuery, idx =>
                        {
                            anyPaint = true;
                            buffer[idx] = penClr;
                        });
                    }
                }
            }

            if (anyPaint)
                request.Splat(scratch.Buffer);
            return anyPaint;
        }

        public override bool Highlight(int idx, PlotRequest req)
        {
            return false;
        }

        public override bool HitTest(int candidateIdx, HitTestArgs args)
        {
            // A hit is any point inside the raster definition's extent.
            return _rasterDefs[candidateIdx].Extent.Contains(args.QueryPoint);
        }

        protected override SpatialIndex<int> ComputeSpatialIndex()
        {
            return SpatialIndex.FromExtents(_rasterDefs.Select(rd => rd.Extent).ToList());
        }
    }
}
