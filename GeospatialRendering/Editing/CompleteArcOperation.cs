/*
 * Deletes all currently selected control points, arcs and nodes of a topology edit layer as one
 * undoable step. The selection is copied when the operation is built. Apply then runs three child
 * operations in turn: control points, then arcs, then nodes. Each later step's indices are first
 * shifted to account for what the earlier steps already removed. Undo reverses the three children
 * in the opposite order.
 */
using System;
using System.Collections.Generic;

using Geospatial.Vectors;
using Geospatial.Vectors.Topology;

using Geospatial.Rendering;
using Geospatial.Rendering.Utilities;
using Geospatial.Vectors.Rendering;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
    public class CompleteArcOperation : TopologyEditOperation
    {
        /// <summary>
        /// This is the open arc index at apply time. UndoInternal throws if the layer's open
        /// feature has changed since then.
        /// </summary>
        int _openFeature;
        /// <summary>
        /// These are the arcs produced when completion split an existing arc. UndoConnectToSplitArc
        /// uses them to rejoin that arc.
        /// </summary>
        CompactList<SplitArcOperation.SplitArcResult> _splitArcs;

        /// <summary>
        /// Set only when TryRemoveCoincidentInternalPoint dropped a point. The point's location is
        /// kept in _lastInternalPointLoc so it can be added back on undo.
        /// </summary>
        bool _replacedLastInternalPoint = false;
        Point _lastInternalPointLoc;

        CompleteOperation _completeOperation;
        private enum CompleteOperation
        {
            ExistingNode,
            NewNode,
            SplitArc,
        }

        public CompleteArcOperation(TopologyEditLayer layer, HitTestArgs args)
            : base(layer, args)
        {
        }

        public override string Description => "Complete arc";

        /// <summary>
        /// The value stays -1 when the arc ends on an existing node. It is set both by a new node
        /// and by the node a split creates.
        /// </summary>
        public bool CreatedNode => _createdNodeFID != -1;

        int _createdNodeFID = -1;
        public int CreatedNodeFID => _createdNodeFID;

        protected override bool ApplyInternal()
        {
            if (!_layer.HasOpenFeature)
            {
                throw new InvalidOperationException("No open feature");
            }

            if (!_layer.IsAdding)
            {
                throw new InvalidOperationException("The arc is not being initialized, and therefore, cannot be completed.");
            }

            var pt = _location.QueryPoint;

            _openFeature = _layer.OpenFeatureIndex;

            // This runs before hit testing, so the end node is not placed right beside a
            // near-duplicate final vertex.
            TryRemoveCoincidentInternalPoint();

            // Nodes are searched within 6 cells and arcs within 3. For example, with a cell size
            // of 2 that is 12 and 6 map units. A node hit wins over an arc hit.
            var nodeHit = _layer.Topology.HitTestNode(pt, 6 * _location.Window.CellSize, out int fid);
            var arcHit = _layer.Topology.HitTestArcs(pt, 3 * _location.Window.CellSize, 3 * _location.Window.CellSize, out var _, out var hitArcs, 5);
            if (nodeHit)
            {
                if (!_layer.OpenFeature.CanFinishAddingAtNode(fid))
                {
                    throw new InvalidOperationException("Completed arc on invalid node.");
                }
                this.ApplyConnectToExistingNode(fid);
            }
            else if (arcHit)
            {
                // If the split fails, the arc ends instead at an end node of the first hit arc.
                var splitResult = ApplyConnectToSplitArc(_location, hitArcs);
                if(!splitResult)
                {
                    var hitArcFID = hitArcs[0].Fid;
                    var arc = _layer.Topology.GetArcPolyline(hitArcFID);
                    var nearestPt = arc.NearestPointOnPolyline(_location.QueryPoint, hitArcs[0].Ranges, out var nearestDist);
                    // If the nearest point lies on the first segment, the arc joins the start
                    // node. Otherwise it joins the end node.
                    if (nearestPt.SegmentIndex == 0)
                    {
                        ApplyConnectToExistingNode(_layer.Topology.Arcs[hitArcFID].StartNode);
                    }
                    else
                    {
                        ApplyConnectToExistingNode(_layer.Topology.Arcs[hitArcFID].EndNode);
                    }
                }
            }
            else
            {
                ApplyConnectToNewNode(pt);
            }
            // This leaves add mode. UndoInternal sets it back to true.
            _layer.IsAdding = false;
            _layer.Invalidate();
            return true;
        }

        private void TryRemoveCoincidentInternalPoint()
        {
            int arcIndex = _layer.OpenFeatureIndex;
            var arc = _layer.Topology.Arcs[arcIndex];
            var intPts = arc.InternalPointCount;
            if (intPts == 0)
            {
                return;
            }
            var intPoints = arc.InternalPoints;
            var lastInt = intPoints[intPoints.Count - 1];
            // The threshold is 10 cells. For example, with a cell size of 0.5, a last internal
            // point 4 units from the click is removed, and one 6 units away is kept.
            var distThreshold = _location.Window.CellSize * 10;
            if (lastInt.DistanceTo(_location.QueryPoint) > distThreshold)
            {
                return;
            }

            arc.InternalPoints.RemoveAt(arc.InternalPointCount - 1);
            _replacedLastInternalPoint = true;
            _lastInternalPointLoc = lastInt;
        }

        /// <summary>
        /// Adds the dropped point back at the end of the internal points, only if apply removed
        /// one.
        /// </summary>
        private void TryReturnCoicidentInternalPoint()
        {
            if(!_replacedLastInternalPoint)
            {
                return;
            }
            int arcIndex = _layer.OpenFeatureIndex;
            var arc = _layer.Topology.Arcs[arcIndex];
            arc.InternalPoints.Add(_lastInternalPointLoc);
        }

        private void ApplyConnectToExistingNode(int nodeId)
        {
            _completeOperation = CompleteOperation.ExistingNode;

            // The node's point is appended to the arc's vector. Then the arc's end (the false
            // flag) is attached to the node, and the internal points are committed.
            _layer.OpenFeature.Vector.Add(_layer.Topology.Nodes[nodeId].Point);
            _layer.Topology.ReconnectArc(_layer.OpenFeatureIndex, nodeId, false);

            _layer.OpenFeature.CommitInternalPoints();
        }

        private void UndoConnectToExistingNode()
        {

        }

        private void ApplyConnectToNewNode(Point pt)
        {
            ApplyConnectToNewNode(pt, out _);
        }
        private void ApplyConnectToNewNode(Point pt, out int fid)
        {
            _completeOperation = CompleteOperation.NewNode;

            // The new node's FID goes into _createdNodeFID, which CreatedNode and
            // UndoConnectToNewNode read.
            _layer.Topology.AddNode(pt, out _createdNodeFID);
            fid = _createdNodeFID;
            _layer.OnNodeAdded(_createdNodeFID);
            _layer.Topology.ReconnectArc(_layer.OpenFeatureIndex, _createdNodeFID, false);

        }

        private void UndoConnectToNewNode()
        {
            _layer.Topology.RemoveNode(_createdNodeFID);
            _layer.OnNodeRemoved(_createdNodeFID);
        }

        private bool ApplyConnectToSplitArc(HitTestArgs location, IList<FeatureSegmentSubset> hitArcs)
        {
            // This is set before the split is tried. If the split fails, the fallback in
            // ApplyInternal overwrites it with ExistingNode.
            _completeOperation = CompleteOperation.SplitArc;

            var split = SplitArcOperation.SplitArc(_layer.Topology, location, hitArcs, out _createdNodeFID, out _splitArcs);
            if(!split)
            {
                return false;
            }

            _layer.OnNodeAdded(_createdNodeFID);
            SplitArcOperation.NotifyArcsAdded(_layer, _splitArcs);
            _layer.Topology.ReconnectArc(_layer.OpenFeatureIndex, _createdNodeFID, false);

            return true;
        }

        private void UndoConnectToSplitArc()
        {
            // The split arcs are rejoined, with each removed arc reported to the layer, before the
            // node is reported removed.
            SplitArcOperation.UnsplitArcs(_layer.Topology, _splitArcs, _createdNodeFID, (x) => _layer.OnArcRemoved(x));
            _layer.OnNodeRemoved(_createdNodeFID);
        }

        protected override bool UndoInternal()
        {
            if (_openFeature != _layer.OpenFeatureIndex)
            {
                throw new EditOperationInvalidStateException("The open feature when applied is not the same as when undone.");
            }

            this.UndoSelectionState();

            var arc = _layer.OpenFeature;
            // The arc's end is detached to node -1 before the per-case undo removes a node or
            // rejoins a split arc.
            _layer.Topology.ReconnectArc(_openFeature, -1, false);

            _layer.IsAdding = true;
            switch (_completeOperation)
            {
                case CompleteOperation.ExistingNode:
                    UndoConnectToExistingNode();
                    break;
                case CompleteOperation.NewNode:
                    UndoConnectToNewNode();
                    break;
                case CompleteOperation.SplitArc:
                    UndoConnectToSplitArc();
                    break;
                default:
                    throw new NotImplementedException();
            }
            // The dropped internal point comes back last, once the arc is open again.
            TryReturnCoicidentInternalPoint();
            return true;
        }
    }
}
