/*
 * Renders several TINs as one layer: an interpolated surface, triangle edges, point markers and
 * optional index labels. Their points can also be hit-tested and selected. Three spatial indexes,
 * over points, triangles and edges, hold (TIN position, element index) tuples; each covers the
 * union extent, is built the first time it is asked for and has its own lock. Edges go by one
 * number packing triangle and edge index, and selectable points by one running number across all
 * TINs. Each render stage paints into a scratch buffer and splats it on its own.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Rasterizers;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.ContextActions;
using Utility.Extensions;
using Utility.Memory;

namespace Geospatial.Rendering.Layers
{
    public class MultiTinRenderLayer : RenderLayer, IVectorRenderLayer, IRasterRenderLayer
    {
        private readonly List<Tin> _tins;
        /// <summary>
        /// Each tuple is (position of the TIN in _tins, point index in that TIN).
        /// </summary>
        private SpatialIndex<Tuple<int, int>> _pointSpatialIndex;
        /// <summary>
        /// Tuples of (TIN position, triangle index), built by ComputeTriangleSpatialIndex.
        /// </summary>
        private SpatialIndex<Tuple<int, int>> _triSpatialIndex;
        /// <summary>
        /// Tuples of (TIN position, packed segment number); see ConvertToSegIndex.
        /// </summary>
        private SpatialIndex<Tuple<int, int>> _segSpatialIndex;

        public override Extent ValidExtent { get; }
        public TinSurfaceFillMode SurfaceFillMode { get; set; }
        /// <summary>
        /// Called with the TIN position and the interpolated Z and M when the fill mode is none of
        /// None, Constant, RenderM and RenderZ; its result is the cell value.
        /// </summary>
        public Func<int, float, float, float> CustomTinRenderFunction { get; set; }
        public VectorSymbology VectorSymbology { get; set; } = VectorSymbology.DefaultSymbology();
        public RasterSymbology RasterSymbology { get; set; } = RasterSymbology.DefaultRasterSymbology();
        public bool RenderEdges { get; set; } = true;
        public bool RenderPoints { get; set; } = true;

        /// <summary>
        /// Callbacks added by AddTriangleHitTestAction; adding the first one also registers the map
        /// hit test.
        /// </summary>
        private readonly List<Func<int, BarycentricWeights, IContextBase>> _triangleHitTestActions = new List<Func<int, BarycentricWeights, IContextBase>>();

        public MultiTinRenderLayer(IList<Tin> tins)
        {
            _tins = tins.ToList();
            ValidExtent = Extent.Union(tins.Select(t => t.Extent));
            VectorSymbology = VectorSymbology.DefaultSymbology();
        }

        protected override bool RenderInternal(PlotRequest plot)
        {
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;
            var painted = false;
            // The |= operator evaluates both sides, so every enabled stage runs even after an
            // earlier one has painted, and the result is true if any stage painted. Stages splat
            // in the order surface, edges, points.
            if (SurfaceFillMode != TinSurfaceFillMode.None) painted |= RenderSurface(plot);
            if (RenderEdges) painted |= RenderSegments(plot);
            if (RenderPoints) painted |= RenderPointSymbols(plot);
            // Labels are added whenever any label flag is on, and they do not affect the returned
            // result.
            if (LabelTris || LabelEdges || LabelPoints) AddIndexLabels(plot);
            return painted;
        }

        private bool RenderSegments(PlotRequest plot)
        {
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;

            using var arrHandle = plot.IntegerScratchSpace.Acquire();
            // Only edges whose index entries meet the view are drawn; the segment index is built
            // here on the first render that needs it.
            var candidates = EnsureGetSegmentSpatialIndex().GetElements(plot.RasterQuery, true);
            var clr = VectorSymbology.PenColor.ToARGB();
            var arr = arrHandle.Buffer;
            var anyPaint = false;

            if (VectorSymbology.PenWidth <= 1)
            {
                foreach (var tuple in candidates)
                {
                    var tIdx = tuple.Item1;
                    var sIdx = tuple.Item2;
                    // Unpacks the segment number into triangle and edge, then takes that edge of
                    // the TIN.
                    var seg = GetSegment(_tins[tIdx], sIdx);
                    seg.Rasterize(plot.RasterQuery, idx => { anyPaint = true; arr[idx] = clr; });
                }
            }
            else
            {
                var ph = new PolygonRasterizer(plot.RasterQuery);
                // Half the pen width in map units; each edge becomes a quad reaching this far to
                // each side of it.
                var offset = VectorSymbology.PenWidth * plot.RasterQuery.CellSize / 2;
                foreach (var tuple in candidates)
                {
                    var tIdx = tuple.Item1;
                    var sIdx = tuple.Item2;
                    var baseSeg = GetSegment(_tins[tIdx], sIdx);
                    var segPlus = baseSeg.Offset(offset);
                    var segMinus = baseSeg.Offset(-offset);
                    // The corners go out along one offset side and back along the other, so the
                    // outline doesn't cross itself.
                    var lineStr = new Polygon(new[] { segPlus.A, segPlus.B, segMinus.B, segMinus.A });
                    ph.Rasterize(lineStr, idx => { anyPaint = true; arr[idx] = clr; });
                }
            }

            if (anyPaint)
            {
                plot.Splat(arrHandle.Buffer);
                return true;
            }
            
            return false;
        }

        private bool RenderPointSymbols(PlotRequest plot)
        {
            if (!ValidExtent.Overlaps(plot.RasterQuery.Extent))
                return false;

            // Markers are squares of side 2 * radius + 1 cells. PointSize 5 gives 2.5, rounded
            // away from zero to 3, so a 7 by 7 marker; PointSize 4 gives 2, so 5 by 5.
            var pointRadius = (int)Math.Round(VectorSymbology.PointSize / 2f, MidpointRounding.AwayFromZero);
            var diagCellSize = pointRadius * plot.RasterQuery.CellSize;
            // The view is grown by the marker radius in map units, so points just outside it still
            // paint the part of their marker that falls inside.
            var plotExt = plot.RasterQuery.Extent.Extend(diagCellSize);
            var candidates = EnsureGetPointSpatialIndex().GetElements(plotExt, false);
            if (candidates.Count == 0)
                return false;

            using var arrHandle = plot.IntegerScratchSpace.Acquire();
            var clr = VectorSymbology.FillColor.ToARGB();
            var arr = arrHandle.Buffer;
            var anyPaint = false;
            int rows = plot.RasterQuery.Rows;
            int cols = plot.RasterQuery.Cols;
            for (var i = 0; i < candidates.Count; i++)
            {
                var tuple = candidates[i];
                var tIdx = tuple.Item1;
                var pIdx = tuple.Item2;
                var p = _tins[tIdx].Points[pIdx];
                // Each candidate is tested again against the grown view on the point itself before
                // its marker is drawn.
                if (plotExt.Contains(p))
                {
                    var px = plot.RasterQuery.CellIndex2D(p);
                    for (var y = px.Y - pointRadius; y <= px.Y + pointRadius; y++)
                    {
                        if (y < 0) continue;
                        // Rows only increase in the loop, so the first row past the bottom ends
                        // it, while rows above the top are skipped; columns work the same way.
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

            if (anyPaint) plot.Splat(arrHandle.Buffer);
            return anyPaint;
        }

        private bool RenderSurface(PlotRequest plot)
        {
            if (SurfaceFillMode == TinSurfaceFillMode.None)
                return false;
            if (SurfaceFillMode == TinSurfaceFillMode.Constant)
                return RenderSurface_Constant(plot);

            // Surface values go into the float scratch buffer, one per cell, at the cell index the
            // rasterizer reports.
            using var rasterDataHandle = plot.DataScratchSpace.Acquire();
            var rasterData = rasterDataHandle.Buffer;

            var anyPaint = false;
            for (var tinIdx = 0; tinIdx < _tins.Count; tinIdx++)
            {
                var tin = _tins[tinIdx];

                if (tin.Extent.Overlaps(plot.RasterQuery.Extent))
                {
                    // The callback gets the cell index, the triangle index in this TIN and the
                    // cell's barycentric weights in that triangle; the weights blend the values at
                    // the corners td.p0, td.p1 and td.p2.
                    tin.Rasterize(plot.RasterQuery, (int px, int tIdx, BarycentricWeights bw) =>
                    {
                        var td = tin.TriangleDefinition[tIdx];

                        float value;
                        if (SurfaceFillMode == TinSurfaceFillMode.RenderM)
                        {
                            value = (float) bw.Interpolate(tin.M[td.p0], tin.M[td.p1], tin.M[td.p2]);
                        }
                        else if (SurfaceFillMode == TinSurfaceFillMode.RenderZ)
                        {
                            value = (float)bw.Interpolate(tin.Z[td.p0], tin.Z[td.p1], tin.Z[td.p2]);
                        }
                        else
                        {
                            // Custom mode interpolates both Z and M, and CustomTinRenderFunction
                            // turns them, with the TIN position, into the cell value.
                            var z = (float)bw.Interpolate(tin.Z[td.p0], tin.Z[td.p1], tin.Z[td.p2]);
                            var m = (float)bw.Interpolate(tin.M[td.p0], tin.M[td.p1], tin.M[td.p2]);
                            value = CustomTinRenderFunction(tinIdx, z, m);
                        }

                        rasterData[px] = value;
                        anyPaint = true;
                    });
                }
            }

            // The raw values go to the request before any colouring, even when no cell was
            // painted.
            plot.SetRasterData(this, rasterData);

            var hp = RasterSymbology.HillshadeProperties;
            // The colour fill is drawn unless hillshade is both enabled and set to override it;
            // with hillshade on but not overriding, the fill is splatted first and the hillshade
            // after it.
            if (!hp.IsEnabled || !hp.OverrideSurfaceFillPaint)
            {
                using var pixelDataHandle = plot.IntegerScratchSpace.Acquire();
                var pixelData = pixelDataHandle.Buffer;
                RasterSymbology.SurfaceFill.ParallelPaint(-9999f, rasterData, pixelData);
                plot.Splat(pixelData);
            }

            if (hp.IsEnabled)
            {
                using var pixelDataHandle = plot.IntegerScratchSpace.Acquire();
                // Hillshade is computed from the same surface values into a fresh integer scratch
                // buffer, using the symbology's zenith, azimuth and Z factor.
                HillshadeOperations.ComputeHillShadeUnsafe(plot.RasterQuery, rasterData, 128, hp.Zenith, hp.Azimuth, hp.ZFactor, pixelDataHandle.Buffer, ParallelizationIntent.YIELD_TO_PARENTS_PROCESSING);
                plot.Splat(pixelDataHandle.Buffer);
            }

            // True if any cell of any TIN was rasterized, whatever the paints after it did.
            return anyPaint;
        }

        private bool RenderSurface_Constant(PlotRequest plot)
        {
            return false;
        }
        
        public void AddTriangleHitTestAction(Func<int, BarycentricWeights, IContextBase> onHit)
        {
            _triangleHitTestActions.Add(onHit);
            // The map hit test is registered only when the first action is added, so later actions
            // add no second registration.
            if (_triangleHitTestActions.Count == 1)
            {
                AddMapHitTest(args =>
                {
                    EnsureGetTriangleSpatialIndex().GetElements(args.QueryPoint);
                    return null;
                });
            }
        }


        public void AddPointHitTestAction(Func<int, IContextBase> onHit)
        {
            AddMapHitTest(args =>
            {
                throw new System.NotImplementedException();
            });
        }

        private readonly object _tsiLock = new object();
        public SpatialIndex<Tuple<int, int>> EnsureGetTriangleSpatialIndex()
        {
            return LazyThreadsafe<SpatialIndex<Tuple<int, int>>>.AllocateOnce(ref _triSpatialIndex, _tsiLock, ComputeTriangleSpatialIndex);
        }
        private SpatialIndex<Tuple<int, int>> ComputeTriangleSpatialIndex()
        {
            // Every triangle is added under its own extent, in an index that spans the union
            // extent of all TINs.
            const int spIdxCellsPerDimensionSquared = 4096;
            var spIdx = new SpatialIndex<Tuple<int, int>>(ValidExtent, spIdxCellsPerDimensionSquared);
            for (var tinIdx = 0; tinIdx < _tins.Count; tinIdx++)
            {
                var tin = _tins[tinIdx];
                var tCount = tin.TriangleCount;
                for (var t = 0; t < tCount; t++)
                {
                    var tuple = new Tuple<int, int>(tinIdx, t);
                    spIdx.Add(tin.TriangleExtent(t), tuple);
                }
            }
            return spIdx;
        }

        private readonly object _psiLock = new object();
        public SpatialIndex<Tuple<int, int>> EnsureGetPointSpatialIndex()
        {
            return LazyThreadsafe<SpatialIndex<Tuple<int, int>>>.AllocateOnce(ref _pointSpatialIndex, _psiLock, ComputePointSpatialIndex);
        }
        private SpatialIndex<Tuple<int, int>> ComputePointSpatialIndex()
        {
            const int spIdxCellsPerDimensionSquared = 4096;
            var spIdx = new SpatialIndex<Tuple<int, int>>(ValidExtent, spIdxCellsPerDimensionSquared);
            for (var tinIdx = 0; tinIdx < _tins.Count; tinIdx++)
            {
                var tin = _tins[tinIdx];
                var pCount = tin.PointCount;
                for (var p = 0; p < pCount; p++)
                {
                    var tuple = new Tuple<int, int>(tinIdx, p);
                    // Points are added by location, one entry for each point of each TIN.
                    spIdx.Add(tin.Points[p], tuple);
                }
            }
            return spIdx;
        }

        private readonly object _ssiLock = new object();
        public SpatialIndex<Tuple<int, int>> EnsureGetSegmentSpatialIndex()
        {
            return LazyThreadsafe<SpatialIndex<Tuple<int, int>>>.AllocateOnce(ref _segSpatialIndex, _ssiLock, ComputeSegmentSpatialIndex);
        }
        private SpatialIndex<Tuple<int, int>> ComputeSegmentSpatialIndex()
        {
            const int spIdxCellsPerDimensionSquared = 4096;
            var spIdx = new SpatialIndex<Tuple<int, int>>(ValidExtent, spIdxCellsPerDimensionSquared);
            for (var tinIdx = 0; tinIdx < _tins.Count; tinIdx++)
            {
                var tin = _tins[tinIdx];
                var tCount = tin.TriangleCount;
                for (var t = 0; t < tCount; t++)
                {
                    var td = tin.TriangleDefinition[t];
                    for (var e = 0; e < 3; e++)
                    {
                        // The triangle across edge e, or -1 when the edge lies on the TIN
                        // boundary.
                        var oIdx = td.AdjacentTriangleIdx(e);
                        // For example, when triangles 5 and 9 share an edge, triangle 5 adds it
                        // and triangle 9 skips it; boundary edges are always added.
                        if (t < oIdx || oIdx == -1)
                        {
                            // this tests an equivalent segment once and only once
                            var sIdx = ConvertToSegIndex(t, e);

                            var seg = tin.Edge(t, e);
                            var tuple = new Tuple<int, int>(tinIdx, sIdx);
                            spIdx.Add(seg, tuple);
                        }
                    }
                }
            }
            return spIdx;
        }

        private static Segment GetSegment(Tin t, int segIdx)
        {
            ConvertFromSegIndex(segIdx, out var tIdx, out var eIdx);
            return t.Edge(tIdx, eIdx);
        }

        private static void ConvertFromSegIndex(int segIdx, out int triIdx, out int edgeIdx)
        {
            // Inverse of ConvertToSegIndex: 23 / 3 = 7 and 23 % 3 = 2 give triangle 7, edge 2.
            triIdx = segIdx / 3;
            edgeIdx = segIdx % 3;
        }
        private static int ConvertToSegIndex(int triIdx, int edgeIdx)
        {
            // Three numbers per triangle, one per edge: triangle 7, edge 2 packs to 23. Edge
            // indices must be 0, 1 or 2 for the packing to round-trip.
            return triIdx * 3 + edgeIdx;
        }

        #region Index labels and point selection

        /// <summary>
        /// Label each triangle (at its centroid), edge (at its middle) or point in view with its
        /// index in its TIN.
        /// </summary>
        public bool LabelTris { get; set; }
        public bool LabelEdges { get; set; }
        public bool LabelPoints { get; set; }

        private void AddIndexLabels(PlotRequest plot)
        {
            var ext = plot.RasterQuery.Extent;
            // Label text comes from the element index within its own TIN, so the same numbers
            // repeat across TINs.
            if (LabelPoints)
                foreach (var tp in EnsureGetPointSpatialIndex().GetElements(ext, true))
                    plot.AddLabel(new Systems.LazyLabelDefinition<int>(i => $"Point {i}", tp.Item2, _tins[tp.Item1].Points[tp.Item2]));
            if (LabelEdges)
                foreach (var tp in EnsureGetSegmentSpatialIndex().GetElements(ext, true))
                {
                    // Edge labels sit at the segment's midpoint and show the packed segment
                    // number.
                    var seg = GetSegment(_tins[tp.Item1], tp.Item2);
                    plot.AddLabel(new Systems.LazyLabelDefinition<int>(i => $"Edge {i}", tp.Item2,
                        new Point((seg.A.X + seg.B.X) / 2, (seg.A.Y + seg.B.Y) / 2)));
                }
            if (LabelTris)
                foreach (var tp in EnsureGetTriangleSpatialIndex().GetElements(ext, true))
                    plot.AddLabel(new Systems.LazyLabelDefinition<int>(i => $"Triangle {i}", tp.Item2, _tins[tp.Item1].Triangles[tp.Item2].Centroid()));
        }

        /// <summary>
        /// The selected TIN points, numbered through the TINs in order: the points of the second
        /// TIN follow those of the first.
        /// </summary>
        public SelectedSet SelectedSet { get; } = new();

        private int PointOffset(int tinIdx)
        {
            // Sums the counts of all TINs before tinIdx. With counts 10, 20 and 5, TIN 2 starts at
            // 30, so its point 3 is number 33.
            int offset = 0;
            for (int i = 0; i < tinIdx; i++)
                offset += _tins[i].Count;
            return offset;
        }

        private Point SelectablePoint(int index)
        {
            // Inverse of PointOffset: 33 passes the 10 points of TIN 0 and the 20 of TIN 1,
            // leaving point 3 of TIN 2. A number past the last TIN throws.
            foreach (var tin in _tins)
            {
                if (index < tin.Count)
                    return tin[index];
                index -= tin.Count;
            }
            throw new ArgumentOutOfRangeException(nameof(index));
        }

        /// <summary>
        /// The nearest point within the hit distance of the query, or -1.
        /// </summary>
        private int HitTestPoint(HitTestArgs args)
        {
            // The hit distance in map units is the layer-wide pixel count times the window's cell
            // size.
            double tol = VectorRenderLayer.HitTestPixelCount * args.Window.CellSize;
            int best = -1;
            double bestDist = double.MaxValue;
            foreach (var tp in EnsureGetPointSpatialIndex().GetElements(args.QueryPoint, tol, true))
            {
                double d = _tins[tp.Item1][tp.Item2].DistanceTo(args.QueryPoint);
                // Keeps only points within tol, and of those the strictly nearest, so on a tie the
                // first one found stays.
                if (d <= tol && d < bestDist)
                {
                    bestDist = d;
                    // Stored as the running number across all TINs, the form SelectedSet uses.
                    best = PointOffset(tp.Item1) + tp.Item2;
                }
            }
            return best;
        }

        public bool Select(Extent selectExt, SelectMode mode)
        {
            // An infinite extent skips the index; the helper gets the total point count of all
            // TINs.
            if (selectExt.IsInfinite())
                return VectorRenderLayer.InfiniteExtentSelectHelper(SelectedSet, mode, _tins.Sum(t => t.Count));
            // Index candidates are filtered by the exact in-or-on test of the point, then turned
            // into running numbers.
            var hits = EnsureGetPointSpatialIndex().GetElements(selectExt, true)
                .Where(tp => selectExt.ContainsOrTouches(_tins[tp.Item1][tp.Item2]))
                .Select(tp => PointOffset(tp.Item1) + tp.Item2).ToList();
            return VectorRenderLayer.SelectHelperPoint(hits, null, mode, SelectedSet);
        }

        /// <summary>
        /// Points are not selected by a line, as topology nodes are not.
        /// </summary>
        public bool Select(Polyline intersectionLine, SelectMode mode) => false;

        /// <summary>
        /// Selects the point under the query by the mode; a miss clears the selection.
        /// </summary>
        public bool Select(HitTestArgs selectArgs, SelectMode mode)
        {
            int hit = HitTestPoint(selectArgs);
            if (hit < 0)
            {
                // A miss clears the selection whatever the mode.
                SelectedSet.Clear();
                return false;
            }
            VectorRenderLayer.SelectHelperPoint(new[] { hit }, selectArgs, mode, SelectedSet);
            // A hit returns true whatever the helper returns.
            return true;
        }

        /// <summary>
        /// Running numbers are mapped back to points through SelectablePoint.
        /// </summary>
        public IList<object> GetSelectedVectors() => SelectedSet.Elements.Select(i => (object)SelectablePoint(i)).ToList();

        public IList<object> GetHitTestVectors(HitTestArgs args, out int hitTestedIdx)
        {
            hitTestedIdx = HitTestPoint(args);
            // hitTestedIdx is the running number of the nearest point, or -1 together with an
            // empty list.
            return hitTestedIdx < 0 ? new List<object>() : new List<object> { SelectablePoint(hitTestedIdx) };
        }

        /// <summary>
        /// TINs carry no geometry version, so there is nothing to freeze while rendering.
        /// </summary>
        public ISpatialVersion GetSpatialVersionContext() => null;

        #endregion
    }
}
