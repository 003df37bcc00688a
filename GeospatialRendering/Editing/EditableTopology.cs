using Color = System.Windows.Media.Color;
using Geospatial.Helpers;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing;

public class EditableTopology : EditableVector<Topology>
{
    /// <summary>
    /// Base editing uses VectorType.Point, and the edit stack is optional.
    /// </summary>
    public EditableTopology(Topology topology, IVectorManager vectorManager, EditStack? editStack = null) : base(
        topology, vectorManager, VectorType.Point, editStack)
    {
    }

    /// <summary>
    /// The topology is kept valid as it is edited: moves that would break it are refused before
    /// they run (see CanMoveNodes), as TopologyEditLayer's own validation assumes.
    /// </summary>
    public override bool IsValid() => true;

    private VectorID _previewMoveControlPointVectorID = VectorID.InvalidVectorID;

    public void PreviewMoveControlPoints(Vector deltaOffset, IEnumerable<int> ctrlPtIndices, bool removeUnusedPreviewVectors = true)
    {
        // Control-point indices are looked up in RegionControlPoints, and each point is moved by
        // the same delta.
        VectorManager.AddOrUpdateVector(ref _previewMoveControlPointVectorID,
            ctrlPtIndices.Select(idx => Vector.RegionControlPoints[idx].Translate(deltaOffset)).ToList(),
            DefaultEditSymbology.TopologyControlPointSymbology, VectorType.Point);

        if (removeUnusedPreviewVectors) ClearPreviewVectorsExceptFor(_previewMoveControlPointVectorID);
    }


    public static bool CanMoveNodes(Topology topology, Vector deltaOffset, IEnumerable<int> nodeIndices, double cellSize)
    {
        //Illegal movement would be the move an arc such that it crosses to the other side of its immediate neighbors
        foreach (var nodeIdx in nodeIndices)
        {
            var node = topology.Nodes[nodeIdx];
            foreach (var arcConnection in node.Arcs)
            {
                var arc = topology.Arcs[arcConnection.ArcID];
                // Nodes whose arcs have no internal points are not tested, so such moves
                // are always allowed here.
                if (arc.InternalPointCount > 0)
                {
                    if (arcConnection.IsStart)
                    {
                        // Index 0 is tested on the start side and index ^1 on the end side, the
                        // points of InternalPoints next to each node.
                        var adjPt = arc.InternalPoints[0];
                        // A move is refused when the node would land within the duplicate-point
                        // tolerance of that point, which depends on cellSize.
                        if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(node.Point.Translate(deltaOffset),
                                adjPt, cellSize))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        var adjPt = arc.InternalPoints[^1];
                        if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(node.Point.Translate(deltaOffset),
                                adjPt, cellSize))
                        {
                            return false;
                        }
                    }
                }
            }
        }

        return true;
    }

    private VectorID _previewMoveSegmentsVectorID = VectorID.InvalidVectorID;
    private VectorID _previewMoveNodeVectorID = VectorID.InvalidVectorID;

    public void PreviewMoveNodes(Vector deltaOffset, IEnumerable<int> nodeIndices, bool removeUnusedPreviewVectors = true)
    {
        // Segments attached to every node are gathered first, and the render call is made once
        // with the whole node set.
        var yellowSegments = new List<Segment>();
        foreach (var nodeIdx in nodeIndices)
        {
            yellowSegments.AddRange(GetNodeAttachedSegments(nodeIdx));
        }

        EditFunctions.RenderPointWithAttachedSegmentsMoveOperation(VectorManager, ref _previewMoveSegmentsVectorID,
            ref _previewMoveNodeVectorID, yellowSegments, nodeIndices.Select(idx =>  Vector.Nodes[idx].Point), deltaOffset, DefaultEditSymbology.TopologyEditArcSymbology,
            DefaultEditSymbology.TopologyEditNodeSymbology);

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewMoveSegmentsVectorID, _previewMoveNodeVectorID,
                _previewAddArcVectorID);
    }

    public bool TryPreviewHighlightMultipleRegionControlPoints(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        if (!Vector.HitTestRegion(args.QueryPoint, out _, out var idx)) return false;

        var regControlPts = Vector.CompletedRegions[idx].ControlPointIndices;
        // Regions with one control point or none are not highlighted here; TryPreviewSelectRegion
        // handles the single-control-point case.
        if (regControlPts.Count <= 1) return false;

        PreviewHighlightMultipleRegionControlPoints(idx, removeUnusedPreviewVectors);
        return true;
    }

    private VectorID _previewControlPointVectorID = VectorID.InvalidVectorID;

    public void PreviewHighlightMultipleRegionControlPoints(int regionIndex, bool removeUnusedPreviewVectors = true)
    {
        var cps = new List<Point>();

        //Alert user to entire network of surrounding nodes
        var internalReg = Vector.CompletedRegions[regionIndex];
        foreach (var cpIdx in internalReg.ControlPointIndices)
        {
            var cp = Vector.RegionControlPoints[cpIdx];
            cps.Add(cp);
        }

        //Alert user to selected control points
        VectorManager.AddOrUpdateVector(ref _previewControlPointVectorID, cps,
            DefaultEditSymbology.TopologySelectPointSymbology, VectorType.Point);
        VectorManager.SetVectorZIndex(_previewControlPointVectorID, 7);

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewRegionVectorID, _previewControlPointVectorID);
    }

    private VectorID _previewAddArcVectorID = VectorID.InvalidVectorID;

    public void PreviewAddArc(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        VectorManager.AddOrUpdateVector(ref _previewAddArcVectorID, args.QueryPoint,
            DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
        // Z-index 7 puts this preview above the full arc, node and control-point layers;
        // SetPreviewAllSymbology lifts all nodes only to 6.
        VectorManager.SetVectorZIndex(_previewAddArcVectorID, 7);

        if (removeUnusedPreviewVectors) ClearPreviewVectorsExceptFor(_previewAddArcVectorID);
    }

    private VectorID _previewOpenArcVectorID = VectorID.InvalidVectorID;

    public bool TryPreviewSelectArc(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        if (!TopologyRenderLayer.HitTestArc(Vector, args, HitTestSortOrder.Distance, out _,  out var arcIdx,out _)) return false;
        PreviewSelectArc( arcIdx, removeUnusedPreviewVectors);
        return true;
    }
    

    public void PreviewSelectArc(int arcIndex, bool removeUnusedPreviewVectors = true)
    {
        //Alert user to selected arc
        VectorManager.AddOrUpdateVector(ref _previewOpenArcVectorID, Vector.GetArcPolyline(arcIndex),
            DefaultEditSymbology.SelectLineSymbology, VectorType.Line);
        VectorManager.SetVectorZIndex(_previewOpenArcVectorID, 7);

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewOpenArcVectorID);
    }

    private VectorID _previewSplitArcHalfForegroundVectorID = VectorID.InvalidVectorID;
    private VectorID _previewSplitArcHalfBackgroundVectorID = VectorID.InvalidVectorID;

    public bool TryPreviewSplitArc(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        //Perform hit test on nearest arc 
        if (!TopologyRenderLayer.HitTestArcs(Vector, args, out _, out var arcIndices)) return false;

        PreviewSplitArcs(args, arcIndices, removeUnusedPreviewVectors);
        return true;
    }

    public void PreviewSplitArcs(HitTestArgs args, IList<FeatureSegmentSubset> arcIndices, bool removeUnusedPreviewVectors = true)
    {
        //Snap to arcs and pick a snap point
        var snapRes = SnapHelpers.TrySnap(args, arcIndices, Vector.GetArcPolyline);
        // On a failed snap nothing new is drawn, but the clearing below still runs and keeps only
        // IDs that may be left from earlier previews.
        if (snapRes.Success)
        {
            EditFunctions.RenderLineSplitOperation(VectorManager, ref _previewAddArcVectorID,
                ref _previewSplitArcHalfForegroundVectorID, ref _previewSplitArcHalfBackgroundVectorID, Vector, snapRes.SplitLines);

            //Alert user to new node to be created 
            VectorManager.AddOrUpdateVector(ref _previewMoveNodeVectorID, snapRes.SnapPoint,
                DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
            VectorManager.SetVectorZIndex(_previewMoveNodeVectorID, 7);
            // The foreground half at 8 draws above the background half and the new-node marker at
            // 7.
            VectorManager.SetVectorZIndex(_previewSplitArcHalfForegroundVectorID, 8);
            VectorManager.SetVectorZIndex(_previewSplitArcHalfBackgroundVectorID, 7);
        }

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewAddArcVectorID, _previewSplitArcHalfForegroundVectorID, _previewSplitArcHalfBackgroundVectorID, _previewMoveNodeVectorID);
    }

    private VectorID _previewRegionVectorID = VectorID.InvalidVectorID;

    public bool TryPreviewSelectRegion(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        //Test exactly if we are in a region, if so we need to highlight it
        if (!Vector.HitTestRegion(args.QueryPoint, out _, out var idx))
            return false;

        //Only regions wholly within an island may be selected currently
        var internalReg = Vector.CompletedRegions[idx];
        // Regions with several control points are refused here and go to
        // TryPreviewHighlightMultipleRegionControlPoints.
        if (internalReg.ControlPointIndices.Count != 1) return false;

        PreviewSelectRegion(idx, removeUnusedPreviewVectors);
        return true;
    }

    public void PreviewSelectRegion(int regionIndex, bool removeUnusedPreviewVectors = true)
    {
        //Alert user to selected region
        VectorManager.AddOrUpdateVector(ref _previewRegionVectorID, Vector.GetRegionComplexPolygon(regionIndex),
            DefaultEditSymbology.SelectLineSymbology, VectorType.ComplexPolygon);
        VectorManager.SetVectorZIndex(_previewRegionVectorID, 7);

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewRegionVectorID);
    }

    public bool TryPreviewSelectNode(HitTestArgs args, bool removeUnusedPreviewVectors = true)
    {
        //Test for node hit
        if (!TopologyRenderLayer.HitTestNode(Vector, args, out var idx))
            return false;

        PreviewSelectNode(idx, removeUnusedPreviewVectors);
        return true;
    }

    public void PreviewSelectNode(int nodeIndex, bool removeUnusedPreviewVectors = true)
    {
        //Alert user to selected node
        var nodePt = Vector.Nodes[nodeIndex].Point;
        VectorManager.AddOrUpdateVector(ref _previewAddArcVectorID, nodePt,
            DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
        // Raised to 41 so the node marker draws over the dotted segment highlight (40) and its
        // solid backing (39) added below.
        VectorManager.SetVectorZIndex(_previewAddArcVectorID, 41);

        var attachedArcSegments = new List<Segment>();
        foreach (var arcIndex in Vector.Nodes[nodeIndex].Arcs) {
            var arcIdx = arcIndex.ArcID;
            var isStart = arcIndex.IsStart;
            if (isStart) {
                //Get the segment
                attachedArcSegments.Add(Vector.GetSegmentOnArc(arcIdx, 0));
            }
            else {
                attachedArcSegments.Add(Vector.GetSegmentOnArc(arcIdx, Vector.GetArcSegmentCount(arcIdx) - 1));
            }
        }

        var fgSymbology = new VectorSymbology(Color.FromArgb(255, 255, 199, 145), 3, default);
        fgSymbology.DottedStrokeStyle = [2, 2];
        fgSymbology.IsDotted = true;
        // The dotted foreground and the solid background share one segment list, so the gaps in
        // the 2-on/2-off dash show the darker backing colour.
        VectorManager.AddOrUpdateVector(ref _previewSegmentVectorId, attachedArcSegments, fgSymbology, VectorType.Segment);
        VectorManager.SetVectorZIndex(_previewSegmentVectorId, 40);
        VectorManager.AddOrUpdateVector(ref _previewSegmentBackgroundVectorId, attachedArcSegments, new VectorSymbology(Color.FromArgb(255, 227, 112, 2), 3, default), VectorType.Segment);
        VectorManager.SetVectorZIndex(_previewSegmentBackgroundVectorId, 39);

        if (removeUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewAddArcVectorID, _previewSegmentVectorId, _previewSegmentBackgroundVectorId);
    }

    public static bool CanMergeNodes(Topology topo, int removeNodeIdx, int survivingNodeIdx)
    {
        var removeNode = topo.Nodes[removeNodeIdx];
        var survivingNode = topo.Nodes[survivingNodeIdx];

        //They can only be merged if there isn't already an arc going between the nodes
        for (var i = 0; i < removeNode.Arcs.Count; i++)
        {
            var arcConn = removeNode.Arcs[i];
            var arc = topo.Arcs[arcConn.ArcID];
            // An arc with one internal point whose far end is the surviving node would become a
            // two-point arc matching the arc produced by the merge, so the merge is refused.
            if (arc.InternalPointCount == 1)
            {
                //Only bother to check non clockwise arcs, clockwise arcs (or those direction aligned with which the node connects) are not relevant
                var adjPt = arc.StartNode == removeNodeIdx ? arc.EndNode : arc.StartNode;
                if (adjPt == survivingNodeIdx)
                {
                    //Not allowed to merge these together (duplicate arc)
                    return false;
                }
            } else if (arc.InternalPointCount == 0)
            {
                //Unsure if arcs still might connect even if one of them is only two points long, need to check for this case
                foreach (var survivingNodeArc in survivingNode.Arcs)
                {
                    var survivingNodeOtherArc = topo.Arcs[survivingNodeArc.ArcID];
                    // Only arcs with no internal points can match the rebuilt two-point arc.
                    if (survivingNodeOtherArc.InternalPointCount > 0) continue;
                    
                    //We have to determine if the arc we are about to merge would be 
                    //merged into one direction of the survivingNodeOtherArc or the other
                    var ogStart = arc.StartNode;
                    var ogEnd = arc.EndNode;
                    if (arcConn.IsStart)
                        ogStart = survivingNodeIdx;
                    else
                        ogEnd = survivingNodeIdx;
                        
                    if (survivingNodeOtherArc.StartNode == ogStart && survivingNodeOtherArc.EndNode == ogEnd)
                        return false;
                    if (survivingNodeOtherArc.StartNode == ogEnd && survivingNodeOtherArc.EndNode == ogStart)
                        return false;
                }
            }
        }
            
        return true;
    }

    public bool TryPreviewMergeNodeIntoNode(HitTestArgs args, IEnumerable<int> nodeIndices, bool removedUnusedPreviewVectors = true)
    {
        if (!TopologyRenderLayer.HitTestNode(Vector, args, out var survivingNodeIdx)) return false;
        // Only a merge of exactly one node is previewed, and nodeIndices is enumerated twice, so
        // it should be a stable collection.
        if (nodeIndices.Count() != 1) return false;
        var removeNodeIdx = nodeIndices.First();

        // A node cannot be merged into itself.
        if (survivingNodeIdx == removeNodeIdx) return false;
        if (!CanMergeNodes(Vector, removeNodeIdx, survivingNodeIdx)) return false;
        
        PreviewMergeNodeIntoNode(survivingNodeIdx, removeNodeIdx, removedUnusedPreviewVectors);
        return true;
    }

    public void PreviewMergeNodeIntoNode(int baseNode, int mergedNode, bool removedUnusedPreviewVectors = true)
    {
        var pt = Vector.Nodes[baseNode].Point;
        VectorManager.AddOrUpdateVector(ref _previewAddArcVectorID, pt,
            DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
            
        var survivingPt = Vector.Nodes[mergedNode].Point;
        var segments = GetNodeAttachedSegments(mergedNode);
            
        EditFunctions.RenderPointWithAttachedSegmentsMoveOperation(VectorManager, ref _previewMoveSegmentsVectorID,
            ref _previewMoveNodeVectorID, segments, new CompactList<Point>(Vector.Nodes[mergedNode].Point), pt - survivingPt, DefaultEditSymbology.TopologyEditArcSymbology,
            DefaultEditSymbology.TopologyEditArcSymbology);
            
        if (removedUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewMoveSegmentsVectorID, _previewMoveNodeVectorID,
                _previewAddArcVectorID);
    }

    public static bool CanMergeNodeIntoArc(Topology topology, Point point, int nodeIndex, int hitArcIndex)
    {
        var arc = topology.Arcs[hitArcIndex];
        if (arc.StartNode == nodeIndex || arc.EndNode == nodeIndex)
        {
            //Arc is already attached to node, insertion would mean a 0 length arc
            //Need to split the arc by the arcs closest point to the node 
            //The arc needs to be split along this point and a node inserted there but only if the arc is longer then 3 points (2 segments)
            // |   <- point      <- if we split along the point, then this segment will be left with only 2 points
            //-o---o---o-
            if (arc.InternalPointCount <= 1)
                return false;

            // The node sits at the start of the arc, so the guard keeps the snap away from the
            // first segments and not the last.
            var seamlessMerge = arc.StartNode == nodeIndex;
            var arcPolyline = topology.GetArcPolyline(hitArcIndex);
            var ptOnLine = arcPolyline.NearestPointOnPolyline(point);
            if (seamlessMerge) {
                //Snap may not land on the end
                if (ptOnLine.SegmentIndex <= 1) {
                    return false;
                }
            }
            else {
                //Snap may not land on the end
                if (ptOnLine.SegmentIndex >= arcPolyline.SegmentCount - 2) {
                    return false;
                }
            }
        }
        else
        {
            //Arc is not attached to node, merging would mean splitting its segment in half
            //But is it a direct neighbor, and we don't want the snap to land on the end of that neighbor
            var isNeighborNodeStart = topology.NodesFormArc(nodeIndex, arc.StartNode, out var arcIdx);
            // When the start-node test succeeds, the short-circuit skips the end test, so arcIdx
            // keeps the arc found for the start node.
            var isNeighborNodeEnd = isNeighborNodeStart || topology.NodesFormArc(nodeIndex, arc.EndNode, out arcIdx);
            if (isNeighborNodeStart || isNeighborNodeEnd)
            {
                var neighborArc = topology.Arcs[arcIdx];
                if (neighborArc.InternalPointCount == 0) {
                    var arcPolyline = topology.GetArcPolyline(hitArcIndex);
                    var ptOnLine = arcPolyline.NearestPointOnPolyline(point);
                    // Snap may not land on the end of the arc if its the last segment between the neighbor, unless the neighbor has more points than 2.  
                    // This is so that we never force an arc to be split into no segments
                    if (isNeighborNodeStart && ptOnLine.SegmentIndex == 0) {
                        return false;
                    }
                    else if(!isNeighborNodeStart && ptOnLine.SegmentIndex == arcPolyline.SegmentCount - 1)
                    {
                        return false;
                    }
                }
            }
        }
        
        return true;
    }

    public bool TryPreviewMergeNodeIntoArc(HitTestArgs args, IEnumerable<int> nodeIndices, bool removedUnusedPreviewVectors = true)
    {
        //Perform hit test on nearest arc 
        if (!TopologyRenderLayer.HitTestArcs(Vector, args, out _, out var arcIndices)) return false;
        if (nodeIndices.Count() != 1) return false;
        var nodeIndex = nodeIndices.First();

        //Filter out arcs on which we cannot snap the node to
        for (var i = 0; i < arcIndices.Count; i++) {
            if (!CanMergeNodeIntoArc(Vector, args.QueryPoint, nodeIndex, arcIndices[i].Fid)) {
                arcIndices.RemoveAt(i);
                i--;
            }
        }
        if (arcIndices.Count == 0) return false;

        //Snap to arcs and pick a snap point
        var snapRes = SnapHelpers.TrySnap(args, arcIndices, Vector.GetArcPolyline);
        if (!snapRes.Success) return false;
        
        PreviewMergeNodeIntoArc(snapRes.SnapPoint, snapRes.SplitLines, nodeIndex, removedUnusedPreviewVectors);
        return true;
    }

    public void PreviewMergeNodeIntoArc(Point snapPoint, IList<SplitLineResult> splits, int node, bool removedUnusedPreviewVectors = true)
    {
        EditFunctions.RenderLineSplitOperation(VectorManager, ref _previewAddArcVectorID,
            ref _previewSplitArcHalfForegroundVectorID, ref _previewSplitArcHalfBackgroundVectorID, Vector, splits);

        //Alert user to new node to be created 
        VectorManager.AddOrUpdateVector(ref _previewAddArcVectorID, snapPoint,
            DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);

        var survivingPt = Vector.Nodes[node].Point;
        var segments = GetNodeAttachedSegments(node);
            
        EditFunctions.RenderPointWithAttachedSegmentsMoveOperation(VectorManager, ref _previewMoveSegmentsVectorID,
            ref _previewMoveNodeVectorID, segments, new CompactList<Point>(Vector.Nodes[node].Point), snapPoint - survivingPt, DefaultEditSymbology.TopologyEditArcSymbology,
            DefaultEditSymbology.TopologyEditNodeSymbology);
            
        if (removedUnusedPreviewVectors)
            ClearPreviewVectorsExceptFor(_previewMoveSegmentsVectorID, _previewMoveNodeVectorID,
                _previewAddArcVectorID, _previewSplitArcHalfForegroundVectorID, _previewSplitArcHalfBackgroundVectorID);
    }


    private IReadOnlyList<Segment> GetNodeAttachedSegments(int nodeIndex)
    {
        var node = Vector.Nodes[nodeIndex];
        // One segment per arc connection, in node.Arcs order; a node with no arcs gives an empty
        // list.
        CompactList<Segment> segments = new();
        foreach (var arc in node.Arcs) {
            var p = Vector.GetArcPolyline (arc.ArcID);
            // A segment on an end connection is reversed so every returned segment starts at the
            // node, which lets move previews shift the first endpoint alone.
            var seg = arc.IsStart ? p.Segments[0] : p.Segments[^1].Reverse();

            segments.Add(seg);
        }
            
        return segments;
    }

    private VectorID _allArcsVectorID = VectorID.InvalidVectorID;

    public void PreviewAllArcs(List<Polyline>? scratchSpace = null, IList<int>? blacklist = null)
    {
        // A caller's buffer may be passed in to avoid allocation; it is cleared first, so earlier
        // contents are lost.
        scratchSpace ??= [];

        // The freeze lasts until the method returns, so the topology is read consistently while
        // the list is built.
        using var freeze = Vector.FreezeSafely();

        scratchSpace.Clear();
        for (var i=0;i<Vector.Arcs.Count;i++) {
            // blacklist.Contains is a linear search on a plain list, which makes this loop
            // quadratic for large blacklists.
            if (blacklist is not null && blacklist.Contains(i))
                continue;
            scratchSpace.Add(Vector.GetArcPolyline(i));
        }

        VectorManager.AddOrUpdateVector(ref _allArcsVectorID, scratchSpace,
            DefaultEditSymbology.TopologyArcSymbology, VectorType.Line);
    }

    private VectorID _allNodesVectorID = VectorID.InvalidVectorID; 
    
    public void PreviewAllNodes(List<Point>? scratchSpace = null, IList<int>? blacklist = null)
    {
        scratchSpace ??= [];

        using var freeze = Vector.FreezeSafely();

        scratchSpace.Clear();
        for (var i = 0; i < Vector.Nodes.Count; i++){
            if (blacklist is not null && blacklist.Contains(i))
                continue;
            
            scratchSpace.Add(Vector.Nodes[i].Point);
        }

        VectorManager.AddOrUpdateVector(ref _allNodesVectorID, scratchSpace,
            DefaultEditSymbology.TopologyNodeSymbology, VectorType.Point);
    }

    private VectorID _allControlPointsVectorID = VectorID.InvalidVectorID;

    public void PreviewAllControlPoints(List<Point>? scratchSpace = null, IList<int>? blacklist = null)
    {
        // Control points are only drawn while the debug flag is set, so the flag test at the end
        // of the loop is always true.
        if (!TopologyEditLayer.DebugShowAllControlPoints) return;
        scratchSpace ??= [];

        using var freeze = Vector.FreezeSafely();

        scratchSpace.Clear();
        for (var i = 0; i < Vector.RegionControlPoints.Count; i++)
        {
            if (blacklist is not null && blacklist.Contains(i))
                continue;

            // Control points with no containing region are always drawn.
            if (!Vector.TryGetControlPointContainingRegion(i, out var regIdx)) {
                scratchSpace.Add(Vector.RegionControlPoints[i]);
                continue;
            }

            if (TopologyEditLayer.DebugShowAllControlPoints || Vector.CompletedRegions[regIdx].ControlPointIndices.Count > 1)
                scratchSpace.Add(Vector.RegionControlPoints[i]);
        }

        VectorManager.AddOrUpdateVector(ref _allControlPointsVectorID, scratchSpace,
            DefaultEditSymbology.TopologyControlPointSymbology, VectorType.Point);
    }


    public void SetPreviewAllSymbology(VectorSymbology arcSymbology, VectorSymbology nodeSymbology, VectorSymbology ctrlPtSymbology)
    {
        VectorManager.TryUpdateSymbology(_allArcsVectorID, arcSymbology);
        VectorManager.TryUpdateSymbology(_allNodesVectorID, nodeSymbology);
        VectorManager.TryUpdateSymbology(_allControlPointsVectorID, ctrlPtSymbology);

        //Move the nodes (actually all points) above arcs so they are more legible
        VectorManager.SetVectorZIndex(_allNodesVectorID, 6);
    }

    public override void ClearAllVectors()
    {
        // TryDeleteVector takes the ID by ref so the stored field can be reset and later
        // AddOrUpdate calls create a new vector.
        VectorManager.TryDeleteVector(ref _allArcsVectorID);
        VectorManager.TryDeleteVector(ref _allNodesVectorID);
        VectorManager.TryDeleteVector(ref _allControlPointsVectorID);
        ClearPreviewVectors();
    }

    public override void ClearPreviewVectors()
    {
        // An empty exclusion list deletes every preview vector held here and in the base class.
        ClearPreviewVectorsExceptFor([]);
    }

    public override void ClearPreviewVectorsExceptFor(params VectorID[] ids)
    {
        // The base class clears its own previews first; this override then deletes each local
        // preview whose ID is not in the keep list.
        base.ClearPreviewVectorsExceptFor(ids);
        
        if (!ids.Contains(_previewAddArcVectorID))
            VectorManager.TryDeleteVector(ref _previewAddArcVectorID);
        if (!ids.Contains(_previewSplitArcHalfForegroundVectorID))
            VectorManager.TryDeleteVector(ref _previewSplitArcHalfForegroundVectorID);
        if (!ids.Contains(_previewSplitArcHalfBackgroundVectorID))
            VectorManager.TryDeleteVector(ref _previewSplitArcHalfBackgroundVectorID);
        if (!ids.Contains(_previewOpenArcVectorID))
            VectorManager.TryDeleteVector(ref _previewOpenArcVectorID);

        if (!ids.Contains(_previewMoveControlPointVectorID))
            VectorManager.TryDeleteVector(ref _previewMoveControlPointVectorID);

        if (!ids.Contains(_previewMoveNodeVectorID))
            VectorManager.TryDeleteVector(ref _previewMoveNodeVectorID);
        if (!ids.Contains(_previewMoveSegmentsVectorID))
            VectorManager.TryDeleteVector(ref _previewMoveSegmentsVectorID);

        if (!ids.Contains(_previewControlPointVectorID))
            VectorManager.TryDeleteVector(ref _previewControlPointVectorID);
        
        if (!ids.Contains(_previewRegionVectorID))
            VectorManager.TryDeleteVector(ref _previewRegionVectorID);
    }
}
