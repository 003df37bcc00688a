/*
 * Draws a topology of nodes, arcs and regions onto a plot raster and lets callers hit-test and
 * select its parts. Rendering holds the topology's read lock and draws in layers: an optional
 * global size-function surface first, then arcs found in the arc spatial index, then nodes sized
 * by their longest adjacent arc, then the single control point of completed regions, with optional
 * index labels. Hit tests turn fixed pixel tolerances into map units through the window cell size
 * and pass them to the topology. The Select methods fill three index sets for arcs, nodes and
 * control points, and the ISelection methods turn those indices back into geometry, skipping
 * indices that lie past the current element counts.
 */
using Geospatial.Rendering.Editing;
using Geospatial.Rendering.Layers.Attributes;
using Geospatial.Rendering.Layers.Selection;
using Geospatial.Rendering.Layers.Selection.EventArgs;
using Geospatial.Rendering.Styles;
using Geospatial.Rendering.Systems;
using Geospatial.Rendering.Systems.Labels;
using Geospatial.Helpers;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.Configuration.Interface;
using Utility.Collections.ScopeAwareListHandling;
using Utility.DataStructures;
using Utility.Interfaces;
using Utility.Logging;
using Utility.Memory;
using Color = System.Windows.Media.Colors;

namespace Geospatial.Rendering.Layers
{
    public class TopologyRenderLayer : RenderLayer, IVectorRenderLayer, ISelection
    {
        private static readonly ILogger _logger = LogHelper.GetLogger("TopologyRenderLayer");

        /// <summary>
        /// Hit tolerances in screen pixels; every hit test multiplies them by the window cell size
        /// to get map units, e.g. a cell size of 0.5 gives a node radius of 3 and arc tolerances of
        /// 1.5.
        /// </summary>
        public const int NodePixelHitDistance = 6;
        public const int ArcInternalPointPixelHitDistance = 3;
        public const int ArcSegmentPixelHitDistance = 3;

        /// <summary>
        /// Each labelling or overlay flag below feeds RenderInternalHelper, and its setter bumps
        /// the render state only on a real change, so setting the same value again does not force a
        /// redraw.
        /// </summary>
        private bool _showArcIndexing;
        private bool _showRegionIndexing;
        private bool _showGlobalSizeFunction;
        
        private readonly Topology _topo;

        #region Indexed Properties
        [PlotOption("Show Arc Indices")]
        public bool ShowArcIndexing
        {
            get => _showArcIndexing;
            set
            {
                if (_showArcIndexing == value) return;
                _showArcIndexing = value;
                IncrementRenderState();
            }
        }
        [PlotOption("Show Region Indices")]
        public bool ShowRegionIndexing
        {
            get => _showRegionIndexing;
            set
            {
                if (_showRegionIndexing == value) return;
                _showRegionIndexing = value;
                IncrementRenderState();
            }
        }
        [PlotOption("Show Global Size Function")]
        public bool ShowGlobalSizeFunction
        {
            get => _showGlobalSizeFunction;
            set
            {
                if (_showGlobalSizeFunction == value) return;
                _showGlobalSizeFunction = value;
                IncrementRenderState();
            }
        }

        /// <summary>
        /// Caches the size-function colour ramp against the TIN's UpdateVersion, so the min/max
        /// scan over all triangles reruns only when the TIN changes.
        /// </summary>
        private readonly Versioned<RasterSymbology> _sizeFunctionSymbologyCache = new();
        /// <summary>
        /// Called once per size-function render; with an unchanged UpdateVersion the stored
        /// symbology is returned and the factory lambda does not run.
        /// </summary>
        public RasterSymbology SizeFunctionRasterSymbology(Tin sizeFunctionTin)
        {
            var output = _sizeFunctionSymbologyCache.Get(
                sizeFunctionTin.UpdateVersion,
                () =>
                {
                    return ComputeSizeFunctionSymbology(sizeFunctionTin);
                }
            );
            return output;
        }
        
        #endregion

        #region Interface Properties
        public Topology Topology => _topo;
        #endregion

        #region Inherited Properties
        /// <summary>
        /// Renders and extent checks are clipped to the topology's own extent, so a plot outside it
        /// draws nothing.
        /// </summary>
        public override Extent ValidExtent => Topology.Extent;
        #endregion
        
        #region Properties
        /// <summary>
        /// The symbology applied to the unselected vectors
        /// </summary>
        public VectorSymbology VectorSymbology { get; set; } = new(Color.Blue, 3);

        /// <summary>
        /// The symbology applied to the unselected points
        /// </summary>
        public VectorSymbology NodeSymbology { get; set; } = new(Color.Black, 3, Color.Green) { PointSize = 8 };
        
        /// <summary>
        /// The symbology applied to the unselected control points
        /// </summary>
        public VectorSymbology ControlPointSymbology { get; set; } = new(Color.Black, 3, Color.Red) { PointSize = 12 };

        /// <summary>
        /// Indices into RegionControlPoints, Nodes and Arcs respectively; the Select methods write
        /// them and the ISelection methods read them. They are not trimmed when elements are
        /// deleted, which is why every reader checks each index against the current count.
        /// </summary>
        public SelectedSet ControlPointSelectedSet = new();
        public SelectedSet NodeSelectedSet = new();
        public SelectedSet ArcSelectedSet = new();
        SelectedSet IVectorRenderLayer.SelectedSet => new SelectedSet();
        public int Count => 1;
        public bool IsEnabled = true;
        #endregion

        /// <summary>
        /// One polygon per thread, reused by the extent Select so each call only overwrites four
        /// corners instead of allocating; being thread-local, concurrent selections on different
        /// threads do not overwrite each other's corners.
        /// </summary>
        private ThreadLocal<Polygon> _selectionExtentPolygonCache = new ThreadLocal<Polygon>(
            () => Polygon.FromExtent(new Extent(0, 0, 1, 1))
        );
        
        #region Constructors
        public TopologyRenderLayer(Topology topo)
        {
            _topo = topo;
        }
        #endregion

        /// <summary>
        /// The topology itself serves as the version context, so spatial version checks follow
        /// topology edits.
        /// </summary>
        public ISpatialVersion GetSpatialVersionContext() => _topo;

        #region Inherited Methods
        /// <summary>
        /// Renders the current vector dataset to the specified image.
        /// </summary>
        /// <param name="plot"></param>
        /// <param name="cache"></param>
        /// <returns></returns>
        protected override bool RenderInternal(PlotRequest plot, ref object? cache)
        {
            // Both symbologies are replaced with the edit defaults on every render, so values
            // assigned through VectorSymbology or NodeSymbology do not survive the next draw;
            // ControlPointSymbology is left as set.
            VectorSymbology = DefaultEditSymbology.TopologyArcSymbology;
            NodeSymbology = DefaultEditSymbology.TopologyNodeSymbology;
            
            // A short bounded wait: if a writer holds the lock past it, this pass reports nothing
            // painted instead of blocking.
            bool lockAcquired = _topo.Lock.TryEnterReadLock(10);
            if (!lockAcquired)
            {
                _logger.LogWarning("Failed to acquire topology read lock.");
                return false;
            }
            
            try
            {
                // Skips all drawing, and the lock is still released by the finally block.
                if (!ValidExtent.Overlaps(plot.RasterQuery.Extent)) return false;

                var output = RenderInternalHelper(plot, ref cache);
                return output;
            }
            catch (Exception e)
            {
                _logger.LogError(e, "Failed to render topology.");
                return false;
            }
            finally
            {
                // Runs on every path after the lock was taken, including early returns and caught
                // exceptions; the failed-acquire path returns before the try, so it never exits a
                // lock it does not hold.
                _topo.Lock.ExitReadLock();
            }
        }

        protected bool RenderInternalHelper(PlotRequest request, ref object? cache)
        {
            // Repeated here so a direct call to this protected helper also stops early when the
            // plot lies outside the topology.
            if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
                return false;
            
            var cellCount = request.RasterQuery.CellCount;

            // A zero-filled buffer with one int per plot cell; the returned handle gives it back
            // to the pool when the method exits.
            using var _ = SharedMemoryPool<int>.Rent(cellCount, 0, out Memory<int> clrBuf);
            
            var clrValue = VectorSymbology.PenColor.ToARGB();

            bool didPaint = false;
            
            // The size-function surface is drawn first so arcs, nodes and control points paint
            // over it.
            if (ShowGlobalSizeFunction)
            {
                didPaint |= RenderInternalSizeFunctionHelper(request, clrBuf);
            }
            
            // This using declaration lasts to the end of the method, not to the closing brace
            // below, so the topology stays frozen through node and control-point drawing as well.
            using var hTopo = this._topo.FreezeSafely();
            {
                // These widths are written onto whatever symbology object RenderInternal assigned,
                // on every render.
                VectorSymbology.PenWidth = 1.0;
                VectorSymbology.PointSize = 4;

                var arcs = Topology.ArcSpatialIndex.GetElements(
                    request.RasterQuery.Extent,
                    false
                );
                // An arc can be listed in several index bins, so the candidate list is
                // deduplicated before each arc polyline is built and drawn.
                FeatureSegmentSubsetHelpers.Dedupe(arcs);
                
                didPaint |= PolylineRenderLayer.Renderer.Render<Polyline, Topology>(
                    request: request,
                    model: Topology,
                    getPolyline: (idx, topo) => topo.GetArcPolyline(idx),
                    candidates: arcs,
                    symbology: VectorSymbology
                );
                
                // Only splatted when something was painted so far, which includes a size-function
                // paint.
                if (didPaint) request.Splat(clrBuf);
            }
            // render points
            {
                // Nodes use the same plot extent; each node's draw size comes from the callback
                // below.
                var nodes = Topology.NodeSpatialIndex.GetElements(request.RasterQuery.Extent, true);
                
                // maxLen is the arc length in pixels at which a node reaches full size; minLength
                // is the length below which it is hidden.
                double maxLen = 50d;
                double minLength = 2d;
                
                didPaint |= PointRenderLayer.PaintDynamicSizing(
                    indices: nodes,
                    symbology: NodeSymbology,
                    getPixelSize: (idx) =>
                    {
                        // get max length adjacent line
                        var node = Topology.Nodes[idx];
                        // Starts at MinValue so a node with no arcs keeps a hugely negative
                        // length, falls under minLength below and gets size 0.
                        double maxLength = double.MinValue;
                        foreach (var arc in node.Arcs)
                        {
                            int arcIdx = arc.ArcID;
                            var arcPolyline = Topology.GetArcPolyline(arcIdx);
                            // Arc labels are added inside the size callback, once for each
                            // node-arc pair visited, so an arc reached from several visible nodes
                            // is labelled once per such node.
                            if (ShowArcIndexing)
                            {
                                var midpoint = _topo.GetArcMidpoint(arcIdx);
                                request.AddLabel(
                                    new LazyLabelDefinition<int>(
                                        (q) => $"Arc {q}",
                                        arcIdx,
                                        midpoint
                                    )
                                );
                            }
                            
                            if (arcPolyline.Length > maxLength)
                            {
                                maxLength = arcPolyline.Length;
                            }
                        }
                        
                        // convert it to pixels
                        var pixelLength = maxLength / request.RasterQuery.CellSize;
                        
                        // Long adjacent arcs cap the node at the full point size; worked example:
                        // longest arc 500 map units at cell size 20 gives 25 pixels.
                        if (pixelLength > maxLen)
                        {
                            return NodeSymbology.PointSize;
                        }

                        // Very short arcs on screen hide the node entirely, e.g. 30 map units at
                        // cell size 20 is 1.5 pixels, under 2, so size 0.
                        if (pixelLength < minLength)
                        {
                            return 0;
                        }
                        
                        // Scales linearly between the limits: 25 pixels with a point size of 8
                        // gives (int)(8 * 25 / 50) = 4; truncation can give 0 for lengths just
                        // above minLength.
                        var output = (int)(NodeSymbology.PointSize * (pixelLength / maxLen));
                        
                        return output;
                    },
                    getPoint: (idx) => Topology.Nodes[idx].Point,
                    request: request,
                    antiAliasPixels: true
                    );
                
                // render control points
                List<Point>? points = null;
                // Walks every completed region, not only those in view; the point and label
                // drawing are left to clip.
                for (int i = 0; i < _topo.CompletedRegions.Count; i++)
                {
                    var reg = _topo.CompletedRegions[i];
                    // Regions with several control points are skipped before the label step too,
                    // so they get neither a drawn control point nor a region label.
                    if (reg.ControlPointIndices.Count > 1)
                    {
                        continue;
                    }
                    else if (reg.ControlPointIndices.Count > 0)
                    {
                        points ??= new List<Point>();
                        points.Add(_topo.RegionControlPoints[reg.ControlPointIndices[0]]);
                    }

                    // The label is anchored at the region's ControlPointIndex and only when it is
                    // non-negative; the label text uses the region's position in CompletedRegions.
                    if (ShowRegionIndexing)
                    {
                        var cpIdx = reg.ControlPointIndex;
                        if (cpIdx >= 0)
                        {
                            var midpoint = _topo.RegionControlPoints[cpIdx];
                            request.AddLabel(
                                new LazyLabelDefinition<int>(
                                    (idx) => $"Region {idx}",
                                    i,
                                    midpoint
                                )
                            );
                        }
                    }
                }
                
                // points stays null when no region has exactly one control point, so the paint
                // call is skipped.
                if (points is not null && points.Count > 0)
                {
                    didPaint |= PointRenderLayer.Paint(
                        points,
                        ControlPointSymbology,
                        request,
                        antiAliasPixels: true
                    );
                }
            }
            
            return didPaint;
        }

        /// <summary>
        /// Scans the Z value at each corner of every non-deleted triangle to get the colour range;
        /// vertices used only by deleted triangles do not affect it.
        /// </summary>
        private RasterSymbology ComputeSizeFunctionSymbology(Tin sizeFunctionTin)
        {
            double maxZ = double.MinValue;
            double minZ = double.MaxValue;
            var triDef = sizeFunctionTin.TriangleDefinition;
            var pts = sizeFunctionTin.Z;
            for (var i = 0; i < triDef.Count; i++)
            {
                var td = triDef[i];
                // Deleted triangles stay in the definition list, so they must be skipped here and
                // in rasterization.
                if (td.IsDeleted) continue; // deleted triangle

                double z0 = pts[td.p0];
                maxZ = Math.Max(maxZ, z0);
                minZ = Math.Min(minZ, z0);

                double z1 = pts[td.p1];
                maxZ = Math.Max(maxZ, z1);
                minZ = Math.Min(minZ, z1);

                double z2 = pts[td.p2];
                maxZ = Math.Max(maxZ, z2);
                minZ = Math.Min(minZ, z2);
            }

            // ensure there's a range for the color map if globally constant
            maxZ = Math.Max(maxZ, minZ + 0.1);

            // The range was widened to at least 0.1 above, so a flat surface at Z = 5 maps over
            // [5, 5.1]; with no live triangles minZ stays at MaxValue and adding 0.1 still gives
            // MaxValue.
            return new RasterSymbology(
                new InterpolatedSurfaceFill(
                    ColorPalettes.SedimentConcentration,
                    values: [minZ, maxZ]
                    )
            );
        }

        /// <summary>
        /// Rasterizes the global size function's TIN into a float grid with -9999 as no-data, then
        /// colours it with the cached symbology; returns whether any cell received a value.
        /// </summary>
        protected bool RenderInternalSizeFunctionHelper(PlotRequest request, Memory<int> clrBuf)
        {
            // Checked again here so the helper does nothing when called directly with the overlay
            // off.
            if (!ShowGlobalSizeFunction)
            {
                return false;
            }
            
            bool anyPaint = false;
            
            // A topology without a size function simply draws no overlay.
            var sizeFn = _topo.GlobalSizeFunction;
            if (sizeFn is null)
            {
                return false;
            }
            
            var tin = sizeFn.Tin;
            
            if (!tin.Extent.Overlaps(request.RasterQuery.Extent))
            {
                return false;
            }

            var cellCount = request.RasterQuery.CellCount;
            
            // Not a using declaration: the buffer's lifetime is decided below, either disposed
            // here or handed to the request.
            var _ = SharedMemoryPool<float>.Rent(cellCount, -9999f, out Memory<float> rasterData);
            
            // The callback receives a cell index, a triangle index and barycentric weights for
            // that cell.
            tin.Rasterize(
                request.RasterQuery,
                (px, tIdx, bw) =>
                {
                    // The span is taken inside the callback because a Span cannot be captured by a
                    // lambda; the Memory can.
                    var _rasterData = rasterData.Span;

                    var td = tin.TriangleDefinition[tIdx];
                    if (td.IsDeleted) return; // deleted triangle

                    // Barycentric interpolation of the three corner Z values gives the surface
                    // value at the cell.
                    float z = (float)bw.Interpolate(
                        tin.Z[td.p0],
                        tin.Z[td.p1],
                        tin.Z[td.p2]
                    );

                    // Cells not covered by a live triangle keep the -9999 fill, which matches the
                    // NDV passed to the renderer, so they stay transparent.
                    _rasterData[px] = z; // store z
                    anyPaint = true;
                }
            );

            // With nothing written the rented buffer is returned at once, since no request will
            // own it.
            if (!anyPaint)
            {
                _.Dispose();
            }
            else
            {
                // From here the request owns the buffer and its release, so this method must not
                // dispose it; rasterData is still read in the render call below.
                request.SetRasterData_TransferOwnership(this, _);
                
                var newRenderer = SizeFunctionRasterSymbology(tin);
                RasterRenderHelper.Render(
                    values: rasterData,
                    plot: request,
                    symbology: newRenderer,
                    NDV: -9999f
                );
            }

            return anyPaint;
        }

        /// <summary>
        /// The sum changes when either the base state (bumped by the display flags) or the
        /// topology's XY version changes, so geometry edits trigger a redraw.
        /// </summary>
        protected override long GetInternalRenderState()
            => base.GetInternalRenderState() +
               this.Topology.VersionXY;

        #region Hit Testing

        /// <summary>
        /// Instance form of the combined hit test against this layer's topology.
        /// </summary>
        public bool HitTest(
            HitTestArgs args,
            out TopologyElementType element,
            out int elementIndex,
            out int subElementIndex
        )
        {
            var output = HitTest(this.Topology, args, out element, out elementIndex, out subElementIndex);
            return output;
        }
        
        public static bool HitTest(
            Topology topology,
            HitTestArgs args,
            out TopologyElementType element,
            out int elementIndex,
            out int subElementIndex
        )
        {
            // Passes one node tolerance and two arc tolerances, each pixel constant scaled by the
            // window cell size, and returns what the topology reports as hit.
            var result = topology.HitTest(
                args.QueryPoint,
                NodePixelHitDistance * args.Window.CellSize,
                ArcInternalPointPixelHitDistance * args.Window.CellSize,
                ArcSegmentPixelHitDistance * args.Window.CellSize,
                out element,
                out elementIndex,
                out subElementIndex);
            
            return result;
        }
        
        #region Off Branch Testing 

        public bool HitTestControlPoint(
            HitTestArgs args,
            out TopologyElementType element,
            out int elementIndex
        )
        {
            var output = HitTestControlPoint(Topology, args, out element, out elementIndex);
            return output;
        }

        /// <summary>
        /// A control point is drawn 12 pixels across, so the 6-pixel node hit radius covers it; the
        /// first control point found in that square is returned.
        /// </summary>
        public static bool HitTestControlPoint(
            Topology topology,
            HitTestArgs args,
            out TopologyElementType element,
            out int elementIndex
        )
        {
            // element is always ControlPoint on return; only elementIndex and the bool tell hit
            // from miss.
            element = TopologyElementType.ControlPoint;
            elementIndex = -1;
            // The query square's side is twice the node radius, e.g. cell size 0.5 gives a 6 by 6
            // map-unit square centred on the query point.
            var queryExt = Extent.CenteredOn(args.QueryPoint, NodePixelHitDistance * args.Window.CellSize * 2);
            // Index candidates are confirmed against the real point below, and the first index in
            // list order that falls inside the square wins, not necessarily the nearest.
            var ctrlPts = topology.ControlPointSpatialIndex.GetElements(queryExt, true);
            for (int i = 0; i < ctrlPts.Count; ++i)
            {
                if (queryExt.Contains(topology.RegionControlPoints[ctrlPts[i]]))
                {
                    elementIndex = ctrlPts[i];
                    return true;
                }
            }

            return false;
        }

        public bool HitTestNode
        (
            HitTestArgs args,
            out int elementIndex
        )
        {
            var result = HitTestNode(Topology, args, out elementIndex);
            return result;
        }
        
        public static bool HitTestNode
        (
            Topology topology,
            HitTestArgs args,
            out int elementIndex
        )
        {
            // Node-only hit test using the same node radius as the combined test.
            var result = topology.HitTestNode(
                args.QueryPoint,
                NodePixelHitDistance * args.Window.CellSize,
                out elementIndex);
            
            return result;
        }

        public bool HitTestArc
        (
            HitTestArgs args,
            HitTestSortOrder mode,
            out TopologyElementType element,
            out int elementIndex,
            out int subElementIndex
        )
        {
            var result = HitTestArc(
                Topology,
                args,
                mode,
                out element,
                out elementIndex,
                out subElementIndex);
            return result;
        }
        
        public static bool HitTestArc
        (
            Topology topology,
            HitTestArgs args,
            HitTestSortOrder mode,
            out TopologyElementType element,
            out int elementIndex,
            out int subElementIndex
        )
        {
            // The cast maps by underlying numeric value, so this layer's HitTestSortOrder and the
            // helpers' enum must keep matching member values.
            var result = topology.HitTestArc(
                args.QueryPoint,
                (Geospatial.Helpers.HitTestSortOrder)mode,
                ArcInternalPointPixelHitDistance * args.Window.CellSize,
                ArcSegmentPixelHitDistance * args.Window.CellSize,
                out element,
                out elementIndex,
                out subElementIndex);
            
            return result;
        }

        public bool HitTestArcs(
            HitTestArgs args,
            out TopologyElementType element,
            out IList<FeatureSegmentSubset> hitArcs
        )
        {
            var result = HitTestArcs(Topology, args, out element, out hitArcs);
            return result;
        }

        public static bool HitTestArcs(
            Topology topology,
            HitTestArgs args,
            out TopologyElementType element,
            out IList<FeatureSegmentSubset> hitArcs
        )
        {
            // Gathers every arc hit instead of a single one, using the same arc tolerances as the
            // single-arc test.
            var results = topology.HitTestArcs(
                args.QueryPoint,
                ArcInternalPointPixelHitDistance * args.Window.CellSize,
                ArcSegmentPixelHitDistance * args.Window.CellSize,
                out element,
                out hitArcs,
                5);
            
            return results;
        }
        #endregion
        #endregion
        #endregion

        #region Selection Methods

        /// <summary>
        /// Applies an infinite-extent selection to arcs, nodes and control points, passing each
        /// set's full element count.
        /// </summary>
        private bool InifiniteSelectHelperAll(
            SelectMode mode
        )
        {
            bool updatedSelection =
                VectorRenderLayer.InfiniteExtentSelectHelper(ArcSelectedSet, mode, Topology.Arcs.Count);
            // The helper call is on the left of || so it always runs; with the operands swapped, a
            // true result would skip updating the remaining sets.
            updatedSelection =
                VectorRenderLayer.InfiniteExtentSelectHelper(NodeSelectedSet, mode, Topology.Nodes.Count) || updatedSelection;
            updatedSelection =
                VectorRenderLayer.InfiniteExtentSelectHelper(ControlPointSelectedSet, mode, Topology.RegionControlPoints.Count) || updatedSelection;

            return updatedSelection;
        }

        public bool Select(
            Polyline lineIntersection,
            SelectMode mode
        )
        {
            // Freezing keeps the topology unchanged while its indices are read and stored.
            using var _ = Topology.FreezeSafely();
            // handle select all and clear cases
            if (lineIntersection.Count == 0)
            {
                // An empty polyline stands for the whole plane, so all three sets are updated
                // through the infinite-extent helper.
                return InifiniteSelectHelperAll(mode);
            }
            

            // Replace empties all three sets here, which is why SelectHelper treats Replace like
            // Append.
            if (mode == SelectMode.Replace)
            {
                this.ControlPointSelectedSet.Clear();
                this.ArcSelectedSet.Clear();
                this.NodeSelectedSet.Clear();
            }

            // select any ones that intersect the line
            var arcBins = Topology.ArcSpatialIndex.GetElements(lineIntersection.Extent, true);
            // Arcs come from the index by the line's bounding box and are then tested against the
            // real polyline; nodes are not selected by a line.
            foreach (var bin in arcBins)
            {
                var polyline = Topology.GetArcPolyline(bin.Fid);
                if (lineIntersection.Intersects(polyline))
                {
                    SelectHelper(ArcSelectedSet, bin.Fid, mode);
                }
            }
            
            // A region counts when its outer ring contains or crosses the line, and then every one
            // of its control points is passed to SelectHelper.
            var regBins = Topology.RegionSpatialIndex.GetElements(lineIntersection.Extent, true);
            foreach (var regBin in regBins)
            {
                var polygonOuterRing = Topology.GetRegionOuterRingPolygon(regBin);
                if (polygonOuterRing.ContainsOrIntersects(lineIntersection))
                {
                    var reg = Topology.CompletedRegions[regBin];
                    foreach (var idx in reg.ControlPointIndices)
                    {
                        SelectHelper(ControlPointSelectedSet, idx, mode);
                    }
                }
            }

            return false;
        }
        
        /// <summary>
        /// Selects all nodes, arcs and region control points that either intersect or
        /// are contained by the specified extent.
        /// </summary>
        /// <param name="selectExt"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public bool Select(
            Extent selectExt,
            SelectMode mode
        )
        {
            // Uses the same freeze and Replace handling as the line form; an infinite extent goes
            // to the select-all helper.
            using var _ = Topology.FreezeSafely();

            if (selectExt.IsInfinite())
            {
                return InifiniteSelectHelperAll(mode);
            }
            
            if (mode == SelectMode.Replace)
            {
                this.ControlPointSelectedSet.Clear();
                this.ArcSelectedSet.Clear();
                this.NodeSelectedSet.Clear();
            }

            // Overwrites the first four vertices of the per-thread polygon with the extent
            // corners, so it traces the selection rectangle used for the arc and region tests.
            var selectedPolygon = _selectionExtentPolygonCache.Value!;
            selectedPolygon[0] = new Point(selectExt.MinX, selectExt.MinY);
            selectedPolygon[1] = new Point(selectExt.MinX, selectExt.MaxY);
            selectedPolygon[2] = new Point(selectExt.MaxX, selectExt.MaxY);
            selectedPolygon[3] = new Point(selectExt.MaxX, selectExt.MinY);

            // Arcs already handled are recorded here, so an arc listed in several bins reaches
            // SelectHelper once, which matters for Toggle.
            var idxSeen = new HashSet<int>();
            
            // Node Bins
            {
                // select nodes
                Topology.NodeSpatialIndex.GetBinRange(
                    selectExt,
                    out var whollyInclusiveBins,
                    out var partiallyInclusiveBins
                );
                
                // Bins lying wholly inside the extent take all their nodes without testing each
                // point.
                foreach (var idx in whollyInclusiveBins)
                {
                    foreach (var nodeIdx in Topology.NodeSpatialIndex.Bins[idx])
                    {
                        SelectHelper(NodeSelectedSet, nodeIdx, mode);
                    }
                }
                
                // nodes have no dimensions, so can use optimized, nonintersecting selection
                foreach (var idx in partiallyInclusiveBins)
                {
                    // Bins only partly inside need a point test; ContainsOrTouches includes nodes
                    // exactly on the edge.
                    foreach (var nodeIdx in Topology.NodeSpatialIndex.Bins[idx])
                    {
                        if (selectExt.ContainsOrTouches(Topology.Nodes[nodeIdx].Point))
                        {
                            SelectHelper(NodeSelectedSet, nodeIdx, mode);
                        }
                    }
                }
            }
            
            // Arc Bins
            {
                // select arcs
                Topology.ArcSpatialIndex.GetBinRange(
                    selectExt,
                    out var whollyInclusiveBins,
                    out var partiallyInclusiveBins
                );

                // Whole-bin arcs are added without a geometry test and marked seen, so a later
                // partial bin listing the same arc skips it.
                foreach (var idx in whollyInclusiveBins)
                {
                    foreach (var fid in Topology.ArcSpatialIndex.Bins[idx])
                    {
                        if (!idxSeen.Add(fid.Fid)) continue;
                        SelectHelper(ArcSelectedSet, fid.Fid, mode);
                    }
                }

                foreach (var idx in partiallyInclusiveBins)
                {
                    foreach (var fid in Topology.ArcSpatialIndex.Bins[idx])
                    {
                        // An arc is marked seen even when the intersection test below fails, since
                        // testing it again from another bin would give the same answer.
                        if (!idxSeen.Add(fid.Fid)) continue;
                        var poly = Topology.GetArcPolyline(fid.Fid);
                        if (selectedPolygon.ContainsOrIntersects(poly))
                        {
                            SelectHelper(ArcSelectedSet, fid.Fid, mode);
                        }
                    }
                }
            }
            
            // Control Points
            {
                // Regions are found by the extent and kept when their outer ring meets the
                // rectangle, which then selects all of that region's control points.
                var regBinIndices = Topology.RegionSpatialIndex.GetElements(selectExt, true);
                foreach (var regIdx in regBinIndices)
                {
                    var polygonOuterRing = Topology.GetRegionOuterRingPolygon(regIdx);
                    if (selectedPolygon.ContainsOrIntersects(polygonOuterRing))
                    {
                        var reg = Topology.CompletedRegions[regIdx];
                        foreach (var cpIdx in reg.ControlPointIndices)
                        {
                            SelectHelper(ControlPointSelectedSet, cpIdx, mode);
                        }
                    }
                }
            }
            
            return false;
        }

        /// <summary>
        /// Selects the nearest node or arc to the selection args
        /// </summary>
        /// <param name="selectArgs"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public bool Select(
            HitTestArgs selectArgs,
            SelectMode mode
            )
        {
            // Freezes the topology so the hit test and region lookups see one state.
            using var _ = Topology.FreezeSafely();
            
            if (mode == SelectMode.Replace)
            {
                this.ControlPointSelectedSet.Clear();
                this.ArcSelectedSet.Clear();
                this.NodeSelectedSet.Clear();
            }

            // With anything already selected in any set, EnsureIncluded keeps the selection as is
            // and reports success without hit testing.
            if (mode == SelectMode.EnsureIncluded)
            {
                if (this.ControlPointSelectedSet.Count > 0 ||
                    this.ArcSelectedSet.Count > 0 ||
                    this.NodeSelectedSet.Count > 0)
                {
                    // someone was already selected; do nothing
                    return true;
                }
            }
            
            bool hit = this.HitTest(
                selectArgs,
                out var element,
                out var elementIndex,
                out var subElementIndex
            );
            
            // A miss clears all three sets whatever the mode, so Append or Toggle on empty space
            // also empties the selection.
            if (!hit)
            {
                // ensure nothing is selected
                this.ControlPointSelectedSet.Clear();
                this.ArcSelectedSet.Clear();
                this.NodeSelectedSet.Clear();
                
                return false;
            }
            
            
            // Arc segments and arc interior points both select the whole arc; only the arc index
            // is stored.
            switch (element)
            {
                case TopologyElementType.ControlPoint:
                    SelectHelper(ControlPointSelectedSet, elementIndex, mode);
                    break;
                case TopologyElementType.ArcSegment:
                case TopologyElementType.ArcInternalPoint:
                    SelectHelper(ArcSelectedSet, elementIndex, mode);
                    break;
                case TopologyElementType.Node:
                    SelectHelper(NodeSelectedSet, elementIndex, mode);
                    break;
                // Clicking inside a region selects its control point only when it has exactly one;
                // otherwise nothing changes, yet the method still returns true.
                case TopologyElementType.Region:
                    var reg = Topology.CompletedRegions[elementIndex];
                    if (reg.ControlPointIndices.Count == 1)
                    {
                        // if there is only one control point, select it
                        SelectHelper(ControlPointSelectedSet, reg.ControlPointIndex, mode);
                    }
                    break;
                default:
                    throw new NotImplementedException();
            }
            
            return true;
        }

        private void SelectHelper(
            SelectedSet selectionSet,
            int elementIndex,
            SelectMode mode
        )
        {
            // Adds, removes or toggles one index in one set according to mode.
            switch (mode)
            {
                    case SelectMode.Append:
                    // Replace only adds because the callers have already cleared the sets.
                    case SelectMode.Replace:
                        selectionSet.Add(elementIndex);
                        break;
                    case SelectMode.Remove:
                        selectionSet.Remove(elementIndex);
                        break;
                    case SelectMode.Toggle:
                        if (selectionSet.Contains(elementIndex))
                        {
                            selectionSet.Remove(elementIndex);
                        }
                        else
                        {
                            selectionSet.Add(elementIndex);
                        }
                        break;
                    // Keeps the set if the index is present; otherwise the set becomes that single
                    // index, e.g. {3, 4} with 5 gives {5}, while {3, 4} with 4 stays {3, 4}.
                    case SelectMode.EnsureIncluded:
                        if (!selectionSet.Contains(elementIndex))
                        {
                            selectionSet.Clear();
                            selectionSet.Add(elementIndex);
                        }
                        break;
                    default:
                        throw new NotImplementedException();
            }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Returns the geometry under the hit point for highlighting, or null on a miss or for a
        /// region with several control points.
        /// </summary>
        public IList<object> GetHitTestVectors(
            HitTestArgs args,
            out int _hitTestedIdx)
        {
            _hitTestedIdx = -1;
            bool testHitResult = HitTest(args,
                out var element,
                out var elementIndex,
                out var subElementIndex);

            if (!testHitResult)
            {
                // nothing hit, so nothing to render
                return null;
            }

            _hitTestedIdx = (int)element + elementIndex + subElementIndex;
            switch (element)
            {
                case TopologyElementType.ControlPoint:
                {
                    // A control point inside a region stands for the whole region polygon; one not
                    // inside any region is returned as the bare point.
                    if (Topology.TryGetControlPointContainingRegion(elementIndex, out var regIdx))
                    {
                        if (Topology.CompletedRegions[regIdx].ControlPointIndices.Count > 1)
                        {
                            // the region will be rendered as a complex polygon; so exclude this
                            return null;
                        }
                        return new CompactList<object>(Topology.GetRegionComplexPolygon(regIdx));
                    }
                    else
                    {
                        return new CompactList<object>(Topology.RegionControlPoints[elementIndex]);
                    }
                }
                // Arcs are returned as their full polyline whichever part of them was hit.
                case TopologyElementType.Node:
                    return new CompactList<object>(Topology.Nodes[elementIndex].Point);
                case TopologyElementType.ArcSegment:
                case TopologyElementType.ArcInternalPoint:
                    return new CompactList<object>(Topology.GetArcPolyline(elementIndex));
                case TopologyElementType.Region:
                {
                    if (Topology.CompletedRegions[elementIndex].ControlPointIndices.Count > 1)
                    {
                        return null; // rendered via control point
                    }
                    return new CompactList<object>(Topology.GetRegionComplexPolygon(elementIndex));
                }
                default:
                    throw new NotImplementedException();
            }
        }

        #region ISelection Interface Implementation

        /// <summary>
        /// Each ISelection call below takes and releases its own freeze, so the three lists may be
        /// built against different topology states if it changes between calls.
        /// </summary>
        IList<object> IBasicSelection.GetSelectedVectors()
        {
            // The selected polylines, region polygons and points are gathered into one list, in
            // the order ISelection gives.
            var output = new List<object>();
            foreach (var pl in ((ISelection)this).GetSelectedPolylines()) output.Add(pl);
            foreach (var cp in ((ISelection)this).GetSelectedComplexPolygons()) output.Add(cp);
            foreach (var pt in ((ISelection)this).GetSelectedPoints()) output.Add(pt);
            return output;
        }

        IReadOnlyList<Point> ISelection.GetSelectedPoints()
        {
            // An empty set returns at once without freezing the topology.
            if (NodeSelectedSet.Count == 0)
                return new CompactList<Point>();

            // FreezeOne and ThawOne bracket the reads so node indices and points stay consistent
            // while the list is built.
            Topology.FreezeOne();
            List<Point> selNodePts = new List<Point>(NodeSelectedSet.Count);
            foreach (var elem in NodeSelectedSet.Elements)
            {
                // Indices at or past the current count are skipped, covering nodes removed since
                // selection.
                if (elem >= Topology.Nodes.Count)
                {
                    // the node has been deleted; ignore
                    continue;
                }
                selNodePts.Add(Topology.Nodes[elem].Point);
            }
            Topology.ThawOne();
            
            return selNodePts;
        }

        IReadOnlyList<Polyline> ISelection.GetSelectedPolylines()
        {
            if (ArcSelectedSet.Count == 0)
                return new CompactList<Polyline>();
            
            Topology.FreezeOne();
            List<Polyline> selArcPolys = new List<Polyline>(ArcSelectedSet.Count);
            foreach (var elem in ArcSelectedSet.Elements)
            {
                if (elem >= Topology.Arcs.Count)
                {
                    // the arc has been deleted; ignore
                    continue;
                }
                // Each selected arc becomes a newly built polyline from the topology.
                selArcPolys.Add(Topology.GetArcPolyline(elem));
            }
            Topology.ThawOne();
            
            return selArcPolys;
        }

        IReadOnlyList<ComplexPolygon> ISelection.GetSelectedComplexPolygons()
        {
            if (ControlPointSelectedSet.Count == 0)
                return new CompactList<ComplexPolygon>();
            
            Topology.FreezeOne();
            List<ComplexPolygon> selCPs = new List<ComplexPolygon>(ControlPointSelectedSet.Count);

            // A selected control point yields its region's polygon only if the point still exists,
            // lies in a region and is that region's ControlPointIndex.
            foreach (var elem in ControlPointSelectedSet.Elements)
            {
                if (elem >= Topology.RegionControlPoints.Count)
                {
                    continue;
                    // the region has been deleted; ignore
                }

                if (!Topology.TryGetControlPointContainingRegion(elem, out var regIdx))
                {
                    continue;
                    // the region has been deleted; ignore
                }

                var reg = Topology.CompletedRegions[regIdx];
                // This also keeps a region from being added twice when several of its control
                // points are selected.
                if (reg.ControlPointIndex != elem)
                {
                    // not the only control point; skip
                    continue;
                }
                selCPs.Add(Topology.GetRegionComplexPolygon(regIdx));
            }
            Topology.ThawOne();
            
            return selCPs;
        }
        #endregion
        #endregion
    }
}
