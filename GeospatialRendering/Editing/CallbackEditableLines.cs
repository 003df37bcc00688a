/*
 * Adapts lines for a shared generic line editor. EditableArc edits one arc that lives inside a
 * Topology: it reads a polyline built from the topology, caches it, and after each apply, undo or
 * redo writes the edited vertices back into the arc's internal points before calling a completion
 * callback. The cache is keyed on the arc's XY version plus a flag that the operation hooks raise,
 * so the order applying, rebuild, applied matters. Arcs only grow at their open end: prepend and
 * attach are refused, and the end can be previewed snapping to a node or onto another arc, each
 * with checks against degenerate connections. EditablePolygon and EditablePolyline are thin
 * wrappers over the same base.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Rendering.Windows;
using Geospatial.Vectors;
using Geospatial.Vectors.Projections;
using Geospatial.Vectors.Topology;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Represents an arc weaving through a <see cref="Topology"/>
    /// </summary>
    public class EditableArc : GenericEditableLine<Polyline>
    {
        /// <summary>
        /// Index into _topology.Arcs; the Arc property reads through it each time rather than
        /// holding the arc.
        /// </summary>
        private int _arcIndex;
        private Topology _topology;
        /// <summary>
        /// Queried on each call, so whether the last vertex is locked can change while this object
        /// lives.
        /// </summary>
        private Func<bool> _isAddingNewArc;
        private TopologyEditLayer.CompleteAndHealTopoology _completeTopology;
        private Polyline _cachedPolyline;

        /// <summary>
        /// Gets the underlying <see cref="Topology.Arc"/> that's being edited.
        /// </summary>
        public Arc Arc => _topology.Arcs[_arcIndex];
        /// <summary>
        /// Forces the next rebuild even when the arc version has not moved; the operation hooks
        /// raise it before an edit runs.
        /// </summary>
        private bool _updateCacheFlag = true;
        /// <summary>
        /// -1 marks a cache that has never been built, which CommitInternalPoints treats as nothing
        /// to write back.
        /// </summary>
        private long _cachedArcVersion = -1L;

        /// <inheritdoc/>
        /// <remarks>
        /// The <see cref="Vector"/> returned is a polyline built from the <see cref="Topology.Arc"/>,
        /// and any number of internal points can be modified by an editor. The cached
        /// polyline is kept in sync with the arc's internal points.
        /// </remarks>
        public override Polyline Vector
        {
            get
            {
                // Rebuilds lazily, so every reader of Vector sees the topology's current geometry.
                TryUpdateCachedPolyline();
                return _cachedPolyline;
            }
        }

        /// <summary>
        /// Updates the cached polyline if necessary.
        /// </summary>
        public void TryUpdateCachedPolyline()
        {
            // Rebuilds when flagged or when the arc's XY version differs from the one recorded at
            // the last build; on first use both hold, since the flag starts true and the stored
            // version is -1.
            if (_updateCacheFlag || Arc.VersionXY != _cachedArcVersion)
            {
                _cachedPolyline = _topology.GetArcPolyline(_arcIndex);
                _updateCacheFlag = false;
                _cachedArcVersion = Arc.VersionXY;
            }
        }

        /// <summary>
        /// Base change detection follows the arc in the topology, not a stored line.
        /// </summary>
        protected override long VersionXY => Arc.VersionXY;

        /// <summary>
        /// Constructs a new <see cref="EditableArc"/>, which cannot be separate from its topology.
        /// </summary>
        /// <param name="arcIndex">The index of the arc in the topology.</param>
        /// <param name="topology">The topology containing the arc.</param>
        /// <param name="isAddingNewArc"></param>
        /// <param name="vectorManager"></param>
        /// <param name="editStack"></param>
        /// <param name="completeTopology"></param>
        /// <param name="pointSelectionCache"></param>
        public EditableArc(int arcIndex, Topology topology, Func<bool> isAddingNewArc, IVectorManager vectorManager, EditStack editStack, TopologyEditLayer.CompleteAndHealTopoology completeTopology, SelectedSet pointSelectionCache) :
            base(null, vectorManager, VectorType.Line, editStack, pointSelectionCache)
        {
            // The base gets null for the line because Vector is overridden to come from the
            // topology.
            _topology = topology;
            _arcIndex = arcIndex;
            _isAddingNewArc = isAddingNewArc;
            _completeTopology = completeTopology;
        }

        public override void DrawSegmentsAndPoints(int start = 0, int end = int.MaxValue, bool forceRedraw = false)
        {
            // Skips the redraw when the arc version matches the last drawn version, unless forced.
            if (_lastInvalidatedVersion == VersionXY && !forceRedraw)
            {
                return;
            }

            _lastInvalidatedVersion = VersionXY;

            // The full-range call draws the whole polyline; any other range draws a slice of it.
            if (start == 0 && end == int.MaxValue)
            {
                VectorManager.AddOrUpdateVector(ref _openFeatureSegmentsVectorId,
                    Vector, DefaultEditSymbology.TopologyEditArcSymbology, VectorType.Line);
            }
            else
            {
                // main segments
                VectorManager.AddOrUpdateVector(ref _openFeatureSegmentsVectorId,
                    // [  |  |0|  |1|  |2|  |3|  ] start: 1, editing: 1, end: 3
                    Vector.Points.Skip(start).Take(end == int.MaxValue ? end : end + 1).ToList(),
                    DefaultEditSymbology.TopologyEditArcSymbology, VectorType.Line);
            }
            // main points
            VectorManager.AddOrUpdateVector(ref _openFeaturePointsVectorId,
                // [  |0|  |1|  |2|  |3|  ] start: 1, editing 1, end: 3
                Vector.Points.Skip(start+1).Take(end).ToList(),
                DefaultEditSymbology.TopologyArcInternalPointSymbology, VectorType.Point);
        }

        /// <summary>
        /// Raising the flag before the edit makes the next Vector read rebuild from the topology
        /// instead of trusting the old cache.
        /// </summary>
        protected override bool OnOperationApplying()
        {
            _updateCacheFlag = true;
            return true;
        }

        /// <summary>
        /// After the edit the cached vertices are written back into the arc, then the topology
        /// completion runs with the matching mode.
        /// </summary>
        protected override bool OnOperationApplied()
        {
            CommitInternalPoints();
            _completeTopology(EditExecutionMode.Execute);
            return true;
        }

        protected override bool OnOperationUndoing()
        {
            _updateCacheFlag = true;
            return true;
        }

        protected override bool OnOperationUndone()
        {
            CommitInternalPoints();
            _completeTopology(EditExecutionMode.Undo);
            return true;
        }
        protected override bool OnOperationRedoing()
        {
            _updateCacheFlag = true;
            return true;
        }

        protected override bool OnOperationRedone()
        {
            CommitInternalPoints();
            _completeTopology(EditExecutionMode.Redo);
            return true;
        }

        /// <summary>
        /// Writes nothing while _updateCacheFlag is still set, so the points are only committed
        /// when Vector was read, and the cache rebuilt, between the "-ing" hook and this one.
        /// </summary>
        public void CommitInternalPoints()
        {
            if(_updateCacheFlag)
            {
                return;
            }
            // Nothing was ever built, or the polyline is empty; this also keeps RemoveAt(0) off an
            // empty collection.
            if (_cachedArcVersion == -1 || _cachedPolyline.Count == 0)
            {
                return;
            }
            var arc = Arc;
            if (arc.InternalPoints == null)
            {
                arc.InternalPoints = new PointCollection(false, false);
            }

            arc.InternalPoints.Clear();
            arc.InternalPoints.AddRange(_cachedPolyline);
            // The first vertex is dropped because the arc's start is held by its start node, not
            // its internal points.
            arc.InternalPoints.RemoveAt(0);

            // The last vertex is dropped only once an end node exists; e.g. 5 cached points leave
            // 3 internal points with an end node, 4 without. The count check covers a one-point
            // cache.
            if (arc.EndNode != -1 && arc.InternalPointCount != 0)
            {
                arc.InternalPoints.RemoveAt(arc.InternalPointCount - 1);
            }

            // Recording the version after the write keeps the next Vector read from rebuilding
            // needlessly.
            _cachedArcVersion = arc.VersionXY;
        }
        /// <summary>
        /// Decides whether this arc's end may snap onto splitArc at point. Any internal point on
        /// this arc makes it valid. Otherwise, when splitArc touches this arc's start node, the
        /// split is refused if splitArc has no internal points, or if the projection falls on the
        /// segment at the shared node or on the vertex where that segment begins.
        /// </summary>
        public bool CanSplitArcAtPoint(Point point, int splitArcIndex, Arc splitArc)
        {
            // if pt to split at is not on an endpoint, then it is automatically a valid split. Otherwise, it could form a triplicate between the other arc and this arc.
            // check if the split arc is the same node that this arc was drawing from
            var fromNode = Arc.StartNode;
            // The projection's SegmentIndex and Fraction locate the split point along the split
            // arc's polyline.
            var splitProjection = _topology.GetArcPolyline(splitArcIndex).NearestPointOnPolyline(point); // split arc
            // Missing internal points count as zero.
            var splitCount = splitArc.InternalPoints?.Count ?? 0;

            if (Arc.InternalPointCount > 0)
            {
                return true;
            }

            if (splitArc.EndNode == fromNode || splitArc.StartNode == fromNode)
            {
                if (splitCount == 0)
                {
                    return false;
                }
            }
            if (splitArc.EndNode == fromNode)
            {
                // With splitCount internal points, segment splitCount is the one reaching the end
                // node, and segment splitCount-1 at fraction 1 is its first vertex.
                if (splitProjection.SegmentIndex == splitCount ||
                    (splitProjection.SegmentIndex == splitCount - 1 && splitProjection.Fraction == 1))
                {
                    return false;
                }
            }
            if (splitArc.StartNode == fromNode)
            {
                // At the start side, segment 0 reaches the node, and segment 1 at fraction 0 is
                // its first vertex.
                if (splitProjection.SegmentIndex == 0 ||
                    (splitProjection.SegmentIndex == 1 && splitProjection.Fraction == 0))
                {
                    return false;
                }
            }
            return true;
        }

        public bool CanFinishAddingAtNode(int nodeIndex)
        {
            return CanFinishAddingAtNode(Arc, nodeIndex);
        }

        /// <summary>
        /// Finishing at any node other than the start node is allowed. Closing back on the start
        /// node needs at least two internal points whose first and last differ; e.g. [A] or [A, B,
        /// A] fail, [A, B] passes.
        /// </summary>
        public static bool CanFinishAddingAtNode(Arc arc, int nodeIndex)
        {
            // cannot finish adding with an arc back on itself
            var fromNode = arc.StartNode;
            if (fromNode != nodeIndex)
            {
                return true;
            }
            if (arc.InternalPointCount <= 1)
            {
                return false;
            }

            var firstInternalPoint = arc.InternalPoints![0];
            if (firstInternalPoint == arc.InternalPoints![^1])
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The first vertex is always locked. The last is locked too unless a new arc is being
        /// added, when it is the vertex being drawn.
        /// </summary>
        protected override bool IsPointInteractionDisabled(int ptIndex)
        {
            if (ptIndex == 0)
            {
                return true;
            }
            if (!_isAddingNewArc())
            {
                return ptIndex == Vector.Count - 1;
            }

            return false;
        }

        /// <summary>
        /// Deletes the arc's own three preview vectors along with the base ones.
        /// </summary>
        public override void ClearPreviewVectors()
        {
            base.ClearPreviewVectors();
            VectorManager.TryDeleteVector(ref _previewAddArcVectorID);
            VectorManager.TryDeleteVector(ref _previewSplitArcHalfForegroundVectorID);
            VectorManager.TryDeleteVector(ref _previewSplitArcHalfBackgroundVectorID);
        }

        /// <summary>
        /// Clears rather than deletes, and spares any id passed in, so snap previews can keep the
        /// vectors they just drew.
        /// </summary>
        public override void ClearPreviewVectorsExceptFor(params VectorID[] ids)
        {
            base.ClearPreviewVectorsExceptFor(ids);
            if (!ids.Contains(_previewAddArcVectorID)) { VectorManager.TryClearVector(ref _previewAddArcVectorID); }
            if (!ids.Contains(_previewSplitArcHalfForegroundVectorID)) { VectorManager.TryClearVector(ref _previewSplitArcHalfForegroundVectorID); }
            if (!ids.Contains(_previewSplitArcHalfBackgroundVectorID)) { VectorManager.TryClearVector(ref _previewSplitArcHalfBackgroundVectorID); }
        }

        #region Preview Snap to Nodes
        /// <summary>
        /// Shared by the node-snap and arc-split previews as the marker or split-point vector.
        /// </summary>
        private VectorID _previewAddArcVectorID = VectorID.Zero;

        public enum SnapMode
        {
            AppendSnap,
            MoveSnap
        }

        /// <summary>
        /// Returns false without drawing when no node is hit or the arc may not finish there.
        /// </summary>
        public bool TryPreviewSnapToNode(HitTestArgs args, SnapMode mode = SnapMode.AppendSnap, bool removeUnusedPreviewVectors = true)
        {
            if (!TopologyRenderLayer.HitTestNode(_topology, args, out var i))
            {
                return false;
            }

            if (!CanFinishAddingAtNode(i))
            {
                return false;
            }

            PreviewSnapEndToNode(i, mode, removeUnusedPreviewVectors);
            return true;
        }

        public void PreviewSnapEndToNode(int nodeIndex, SnapMode mode = SnapMode.AppendSnap, bool removeUnusedPreviewVectors = true)
        {
            var topologyNode = _topology.Nodes[nodeIndex];
            // Draws a marker on the node, then sets its z-index before the end vertex is previewed
            // snapping to it.
            VectorManager.AddOrUpdateVector(ref _previewAddArcVectorID, topologyNode.Point, DefaultEditSymbology.TopologyAddNodeSymbology, VectorType.Point);
            VectorManager.SetVectorZIndex(_previewAddArcVectorID, 9);
            PreviewSnap(mode, topologyNode.Point);
            if (removeUnusedPreviewVectors)
            {
                // Keeps the base point and segment previews plus the marker; any other preview is
                // cleared.
                ClearPreviewVectorsExceptFor(_previewPointVectorId,
                    _previewSegmentVectorId,
                    _previewSegmentBackgroundVectorId,
                    _previewAddArcVectorID);
            }
        }

        private void PreviewSnap(SnapMode mode, Point snapPt)
        {
            switch (mode)
            {
                case SnapMode.AppendSnap:
                    // Removal of unused previews is left to the caller, which spares its own
                    // vectors.
                    PreviewAppendPoint(snapPt, false, true);
                    return;
                case SnapMode.MoveSnap:
                    // Reuses a one-element list holding the last vertex index, refilled only when
                    // stale; e.g. Count 5 gives [4].
                    if(_previewScratchSpaceList.Count == 0 || _previewScratchSpaceList[0] != Count - 1)
                    {
                        _previewScratchSpaceList.Clear();
                        _previewScratchSpaceList.Add(Count - 1);
                    }
                    // Moves the last vertex by the offset to the snap point; e.g. last (10,10) and
                    // snap (12,9) give (2,-1).
                    PreviewMovePoints(_previewScratchSpaceList, snapPt - Vector[^1], true, false);
                    return;
                default:
                    throw new ArgumentOutOfRangeException(nameof(mode));
            }
        }
        private List<int> _previewScratchSpaceList = new List<int>(1);
        #endregion

        #region Preview Snap to Arcs
        private VectorID _previewSplitArcHalfForegroundVectorID = VectorID.Zero;
        private VectorID _previewSplitArcHalfBackgroundVectorID = VectorID.Zero;
        public bool TryPreviewSnapToArc(HitTestArgs args, SnapMode mode = SnapMode.AppendSnap, bool removeUnusedPreviewVectors = true)
        {
            if (!TopologyRenderLayer.HitTestArcs(_topology, args, out _, out var validArcs))
            {
                return false;
            }

            // remove arcs that cannot be split at the query point
            for (var i = 0; i < validArcs.Count; i++)
            {
                // Filters candidates in place; decrementing i after RemoveAt keeps the element
                // that slid into slot i from being skipped.
                var splitArcIndex = validArcs[i].Fid;
                if (!CanSplitArcAtPoint(args.QueryPoint, splitArcIndex, _topology.Arcs[splitArcIndex]))
                {
                    validArcs.RemoveAt(i);
                    i--;
                }
            }
           
            // Snaps against only the arcs left after filtering, using the topology to build each
            // arc's polyline.
            var k = SnapHelpers.TrySnap(args, validArcs, _topology.GetArcPolyline);
            if (!k.Success)
            {
                return false;
            }
           
            PreviewSnapEndToArc(k.SnapPoint, k.SplitLines, mode, removeUnusedPreviewVectors);
            return true;
        }

        public void PreviewSnapEndToArc(Point splitPoint, IList<SplitLineResult> splits, SnapMode mode = SnapMode.AppendSnap, bool removeUnusedPreviewVectors = true)
        {
            // Draws the split preview into the marker id and the two split-half ids before the end
            // vertex snaps.
            EditFunctions.RenderLineSplitOperation(VectorManager, ref _previewAddArcVectorID, ref _previewSplitArcHalfForegroundVectorID, ref _previewSplitArcHalfBackgroundVectorID, _topology, splits);
            PreviewSnap(mode, splitPoint);
            if(removeUnusedPreviewVectors)
            {
                ClearPreviewVectorsExceptFor(_previewPointVectorId,
                _previewSegmentVectorId,
                _previewSegmentBackgroundVectorId,
                _previewAddArcVectorID,
                _previewSplitArcHalfForegroundVectorID,
                _previewSplitArcHalfBackgroundVectorID);
            }
           
        }
        #endregion

        #region Add
        public override bool TryPreviewAttachEndPoint(HitTestArgs hitTest)
        {
            // The Try form returns false, while PreviewAttachEndPoint and AttachEndPoint throw.
            return false; // disables final click not able to add point
        }

        public override void PreviewAttachEndPoint(HitTestArgs hitTest, bool clearUnusedPreviewVectors = true)
        {
            throw new NotSupportedException("Attach is not supported for Arcs");
        }

        public override bool TryAttachEndPoint(HitTestArgs hitTest, out int insertedIndex)
        {
            insertedIndex = -1;
            return false;
        }

        public override void AttachEndPoint(HitTestArgs hitTest)
        {
            throw new NotSupportedException("Attach is not supported for Arcs");
        }

        public override bool TryPreviewAppendPoint()
        {
            // An arc that already has an end node cannot grow; appending is only for an arc still
            // being drawn.
            if(Arc.EndNode != -1)
            {
                return false;
            }
            return base.TryPreviewAppendPoint();
        }

        public override void PreviewAppendPoint(Point point, bool removeUnusedPreviewVectors = true, bool isOpenEnded = true)
        {
            if (Arc.EndNode != -1)
            {
                throw new NotSupportedException("Appending to an arc is not supported unless it is being initialized and does not have two end nodes yet.");
            }
            base.PreviewAppendPoint(point, removeUnusedPreviewVectors, isOpenEnded);
        }

        public override bool TryAppendPoint(HitTestArgs args, bool allowDuplicatePoints = false)
        {
            if (Arc.EndNode != -1)
            {
                return false;
            }
            return base.TryAppendPoint(args, allowDuplicatePoints);
        }
        public override void AppendPoint(HitTestArgs args, bool allowDuplicatePoints = false)
        {
            if (Arc.EndNode != -1)
            {
                throw new NotSupportedException("Appending to an arc is not supported unless it is being initialized and does not have two end nodes yet.");
            }
            // The base receives false for allowDuplicatePoints whatever the caller passes.
            base.AppendPoint(args, false);
        }

        /// <summary>
        /// Prepending is refused in every form: the Try methods return false, the others throw.
        /// </summary>
        public override bool TryPreviewPrependPoint()
        {
            return false;
        }

        public override void PreviewPrependPoint(HitTestArgs hitTest, bool clearUnusedPreviewVectors = true)
        {
            throw new NotSupportedException("Preprend is not supported for Arcs");
        }

        public override bool TryPrependPoint()
        {
            return false;
        }

        public override void PrependPoint(HitTestArgs hitTest)
        {
            throw new NotSupportedException("Preprend is not supported for Arcs");
        }
        #endregion

        /// <summary>
        /// Only selected indices 2 and Count-3 get the node check; other indices go straight to the
        /// base validation.
        /// </summary>
        protected override bool ValidateMoveSelectedPoints(HitTestArgs location)
        {
            foreach(var k in SelectedPoints.Elements)
            {
                // check nodes
                if (k == 2)
                {
                    // The tolerance is six window cells, so the search radius scales with the
                    // current view.
                    if(_topology.HitTestNode(location.QueryPoint, 6 * location.Window.CellSize, out var node)
                        && node == Arc.StartNode)
                    {
                        return false;
                    }
                }

                if (k == Vector.Count - 3)
                {
                    if (_topology.HitTestNode(location.QueryPoint, 6 * location.Window.CellSize, out var node)
                        && node == Arc.EndNode)
                    {
                        return false;
                    }
                }
            }
            return base.ValidateMoveSelectedPoints(location);
        }
    }

    /// <summary>
    /// Represents a polygon with a <see cref="GenericEditableLine{T}.Vector"/> that can be edited.
    /// </summary>
    public class EditablePolygon : GenericEditableLine<Polygon>
    {
        /// <summary>
        /// Gets the <see cref="Polygon"/> being edited.
        /// </summary>
        public Polygon Polygon => Vector;

        /// <summary>
        /// Constructs a new <see cref="EditablePolygon"/> based on a line.
        /// </summary>
        /// <param name="line">The underlying polyline. It changes as this class is used, so there is only one source of truth.</param>
        /// <param name="vectorManager"></param>
        /// <param name="editStack"></param>
        /// <param name="selectionCache"></param>
        public EditablePolygon(Polygon line, IVectorManager vectorManager, EditStack editStack, SelectedSet? selectionCache = null) : base(line, vectorManager, VectorType.Polygon, editStack, selectionCache)
        {
        }

        public override void PreviewMoveSelectedPoints(HitTestArgs hitTest, Point interactionStartPt, bool removeUnusedPreviewVectors = true)
        {
            // Passes false as the third argument instead of the base's value.
            PreviewMoveSelectedPointsInternal(hitTest.QueryPoint, interactionStartPt, false, removeUnusedPreviewVectors);
        }

        public override void PreviewInsertPoint(Point queryPt, int index, bool isOpenEnded = true)
        {
            // Always previews with removeUnusedPreviewVectors false and isOpenEnded true, whatever
            // isOpenEnded the caller passes.
            PreviewInsertPointInternal(queryPt, index, removeUnusedPreviewVectors: false, isOpenEnded: true);
        }

        /// <summary>
        /// Lets an EditablePolygon stand where a Polygon is expected, yielding its current Vector.
        /// </summary>
        public static implicit operator Polygon(EditablePolygon ep) => ep.Polygon;
    }

    /// <summary>
    /// Represents a polyline with a <see cref="GenericEditableLine{T}.Vector"/> that can be edited.
    /// </summary>
    public class EditablePolyline : GenericEditableLine<Polyline>
    {
        /// <summary>
        /// Gets the <see cref="Polyline"/> being edited.
        /// </summary>
        public Polyline Line => Vector;
        /// <summary>
        /// Constructs a new <see cref="EditablePolyline"/> based on a line.
        /// </summary>
        /// <param name="line">The underlying polyline. It changes as this class is used, so there is only one source of truth.</param>
        /// <param name="vectorManager"></param>
        /// <param name="editStack"></param>
        /// <param name="selectionCache"></param>
        public EditablePolyline(Polyline line, IVectorManager vectorManager, EditStack editStack, SelectedSet? selectionCache = null) : base(line, vectorManager, VectorType.Line, editStack, selectionCache)
        {
        }
    }
}
