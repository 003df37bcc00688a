using Geospatial.Rendering.Editing;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Undoable split of the arcs under a click into pieces that meet at one new node; it keeps
    /// what Undo needs to rejoin them.
    /// </summary>
    public class SplitArcOperation : TopologyEditOperation
    {
        #region Subclasses

        /// <summary>
        /// Store information about an Arc that was split in this operation,
        /// so that we can undo it.
        /// </summary>
        public struct SplitArcResult
        {
            public int AddedArcFID;
            public SplitLineResult SplitLineResult;

            public Point BeforeSnappedVerticeLocation;
            public Point AfterSnappedVerticeLocation;
            public int OriginalArcFID => SplitLineResult.FID;

            /// <summary>
            /// Indicates that the SplitPoint was intercepted on a InternalPoint or between point and a node.
            /// Requiring us to store additional data for the undo.
            /// </summary>
            public bool SplitLineWasOnInternalPoint => SplitLineResult.IsSnappedToVertice;
        }
        #endregion


        private CompactList<SplitArcResult> _splitArcs;
        private int _newNodeFID;

        /// <summary>
        /// Creates a new SplitArcOperation to be applied. This does not modify anything until ApplyInternal is called.
        /// </summary>
        public SplitArcOperation(TopologyEditLayer layer, HitTestArgs args) : base(layer, args)
        {
        }

        public override string Description => "Split Arc";

        protected override bool ApplyInternal()
        {
            Point worldPnt = _location.QueryPoint;
            // The tolerance is three cells of the current window, so the pick distance scales with
            // zoom.
            bool intercepted = _layer.Topology.HitTestArcs(worldPnt, 3 * _location.Window.CellSize, 3 * _location.Window.CellSize, out var _, out var arcIntercepts, 5);
            if (!intercepted)
            {
                return false;
            }
            
            // Selection is cleared and any open feature committed before the topology changes, so
            // neither refers to arcs as they were before the split.
            ClearAllSelection();

            _layer.IsAdding = false;
            _layer.OpenFeature?.CommitInternalPoints();

            bool successful = SplitArc(_layer.Topology, _location, arcIntercepts, out int addedNodeFID, out _splitArcs);
            if (!successful)
            {
                return false;
            }

            // Notify the layer about the changes
            _layer.OnNodeAdded(addedNodeFID);
            NotifyArcsAdded(_layer, _splitArcs);

            // Kept for UndoInternal, which removes this node after rejoining the arcs.
            _newNodeFID = addedNodeFID;
            return true;
        }

        public static void NotifyArcsAdded(TopologyEditLayer layer, CompactList<SplitArcResult> splitArcs)
        {
            // Notifies in ascending FID order, which is the order the added arcs were appended.
            var orders = splitArcs.OrderBy(res => res.AddedArcFID);
            foreach (var item in orders)
            {
                layer.OnArcAdded(item.AddedArcFID);
            }
        }

        /// <summary>
        /// Can't split when we're at the endpoints, since we don't want to produce 0 size arcs
        /// </summary>
        /// <returns></returns>
        public static bool CanSplit(Topology topology, PointOnPolyline pop, int arcIndex)
        {
            // Exact comparisons: a split at the very start or end of the arc would leave a piece
            // of zero length.
            if (pop.SegmentIndex == 0 && pop.Fraction == 0)
            {
                return false;
            }

            int segmentCount = topology.GetArcSegmentCount(arcIndex);
            if (pop.SegmentIndex == segmentCount - 1 && pop.Fraction == 1)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Splits all these arcs at the intercept point, producing 2 arcs, who share a new node, where the old
        /// line was split.
        /// </summary>
        /// <param name="arcs"></param>
        /// <returns></returns>
        public static bool SplitArc(Topology topology, HitTestArgs location, IList<FeatureSegmentSubset> arcs,
            out int addedNodeFID, out CompactList<SplitArcResult> splitArcs)
        {
            addedNodeFID = -1;
            splitArcs = new CompactList<SplitArcResult>();
            
            var trySnapRes = SnapHelpers.TrySnap(location, arcs, topology.GetArcPolyline);
            var mode = trySnapRes.Result;

            if (mode == SnapMode.NoSnap)
            {
                return false;
            }
            if (mode == SnapMode.FailedLineIntersection)
            {
                return false;
            }

            /*SplitArc can split a node into 2 pieces, that then results in those lines being intersected on on the same segment twice,
             *which results in a wrong PointOnLine, since it's expecting to have not been split. To solve that issue,
             *this code, progressively splits all the arcs in a way proportional to the intercepts.*/
            CompactList<SplitLineResult> lineIntercepts = trySnapRes.SplitLines;
            bool nodeAdded = false;
            addedNodeFID = -1;

            // At most two intercepts are handled; a third throws rather than producing a wrong
            // split.
            if (lineIntercepts.Count > 2)
            {
                throw new NotImplementedException("Currently doesn't support more than 2 split lines.");
            }
            for (int i = 0; i < lineIntercepts.Count; i++)
            {
                var line = lineIntercepts[i];
                // Two consecutive intercepts on the same FID: the first split has already moved
                // the far part of this arc onto the added arc, so this intercept is remapped onto
                // it.
                if (i > 0 && lineIntercepts[i - 1].FID == line.FID && splitArcs.Count > 0)
                {
                    // Shift FID and PointOnLine's
                    var last = splitArcs[^1];
                    int snapshotSplitVertices = last.SplitLineResult.SnappedVertices.Count;
                    // Segments before the intercept now belong to the shortened arc plus any
                    // vertices the first split dropped. Example: 6 internal points, first split at
                    // segment 2 with no snap leaves 2 points, so original segment 4 becomes
                    // segment 2 of the added arc.
                    int lastSplitInternalPointCount = topology.Arcs[line.FID].InternalPointCount + snapshotSplitVertices;
                    int newFid = last.AddedArcFID;
                    line.FID = newFid;
                    var shiftedPoint = line.Point;
                    shiftedPoint.SegmentIndex = line.Point.SegmentIndex - lastSplitInternalPointCount;
                    line.Point = shiftedPoint;

                    if (line.IsSnappedToVertice)
                    {
                        for (int j = 0; j < line.SnappedVertices.Count; j++)
                        {

                            int v = line.SnappedVertices[j];
                            // A vertex already taken by the previous split is dropped; j-- keeps
                            // the loop on the element that moves into its slot.
                            if (snapshotSplitVertices != 0 && last.SplitLineResult.SnappedVertices.Contains(v))
                            {
                                // Was snapped from previous iteration
                                line.SnappedVertices.RemoveAt(j);
                                j--;
                                continue;
                            }

                            line.SnappedVertices[j] -= lastSplitInternalPointCount;//Shift by the vertices of the previous FID
                        }
                    }
                    //Commit
                    lineIntercepts[i] = line;
                }


                int index = line.FID;
                // SplitArc can't split at the endpoints of the arc.
                if (CanSplit(topology, line.Point, index))
                {
                    // Add node if not already added
                    if (!nodeAdded)
                    {
                        topology.AddNode(line.Point.Point, out addedNodeFID);
                        nodeAdded = true;
                    }
                    splitArcs.Add(SplitArc(topology, line, addedNodeFID));
                }
            }


            // False when every intercept sat on an arc endpoint.
            return splitArcs.Count > 0;
        }

        /// <summary>
        /// Splits an arc at the given point, creating a new arc attached to the given node.
        /// The original arc is shortened to end at the node, the new arc runs from the node to the old end node.
        /// </summary>
        /// <returns></returns>
        private static SplitArcResult SplitArc(Topology topology, SplitLineResult lineSplit, int newNodeFid)
        {
            
            // Arc is shortened, but FID:s remains consistent
            // NewArc is appended to end, does not become next FID.

            var arc = topology.Arcs[lineSplit.FID];
            var split = lineSplit.Point;

            int before = lineSplit.FID;

            List<Point> beforeInternal;
            List<Point> afterInternal;

            Point snappedBeforePoint = Point.NullPoint;
            Point snappedAfterPoint = Point.NullPoint;
            // Without internal points both pieces are single segments between their nodes.
            if (arc.InternalPointCount == 0)
            {
                beforeInternal = new List<Point>();
                afterInternal = new List<Point>();
            }
            else
            {
                int beforeStart = 0;
                int beforeEnd = split.SegmentIndex;
                int beforeLength = beforeEnd - beforeStart;

                int afterStart = split.SegmentIndex;
                int afterEnd = arc.InternalPointCount;

                int afterLength = afterEnd - afterStart;
                if (lineSplit.IsSnappedToVertice)
                {
                    // botheSnapped refers to if a Vertex was snapped towards start and towards end.
                    bool bothwSnapped0 = false, bothSnapped1 = false;
                    for (int i = 0; i < lineSplit.SnappedVertices.Count; i++)
                    {
                        // Subtracting one turns the vertex index into an internal-point index
                        // comparable with beforeLength.
                        int snap = lineSplit.SnappedVertices[i] - 1;
                        if (snap < beforeLength)
                        {
                            bothwSnapped0 = true;
                        }
                        else if (snap >= beforeLength)
                        {
                            bothSnapped1 = true;
                        }
                    }

                    if (bothwSnapped0)
                    {
                        snappedBeforePoint = arc.InternalPoints[split.SegmentIndex - 1];
                        // A snapped vertex next to the split is left out of the piece because the
                        // new node takes its place; its location is kept so undo can restore it.
                        beforeLength--;
                    }

                    if (bothSnapped1)
                    {
                        snappedAfterPoint = arc.InternalPoints[split.SegmentIndex];
                        // The vertex after the split is skipped for the same reason.
                        afterStart += 1;
                        afterLength--;
                    }
                }

                beforeInternal = arc.InternalPoints.GetRange(beforeStart, beforeLength);
                afterInternal = arc.InternalPoints.GetRange(afterStart, afterLength);
            }


            // The new arc is appended with a fresh FID, so the original FID stays on the shortened
            // first piece.
            topology.AddArc(newNodeFid, arc.EndNode, afterInternal, out int after);

            // Both pieces get the same attribute values, copied from the original row before it is
            // shortened.
            topology.ArcMetadata.SetRow(after, 
                topology.ArcMetadata[before].ItemArray.ToArray());

            topology.Arcs[before].SetPoints(beforeInternal);
            topology.ReconnectArc(before, newNodeFid, false);

            // Undoing operation is to
            // 1. Delete the node,
            // 2. Delete after arc, and return the split point.
            // 3. Attach the existing two arcs to the node on the other side, that is determined by the operation.            

            return new SplitArcResult()
            {
                AddedArcFID = after,
                SplitLineResult = lineSplit,
                BeforeSnappedVerticeLocation = snappedBeforePoint,
                AfterSnappedVerticeLocation = snappedAfterPoint
            };
        }

        public static bool UnsplitArcs(Topology topology, IList<SplitArcResult> splitArcs, int addedNodeFID, Action<int> arcRemovedCallback = null)
        {
            // Descending FID undoes splits in reverse order: when one arc was split twice, the
            // second added piece is joined back onto the first added piece before that piece
            // rejoins the original.
            foreach (var attach in splitArcs.OrderByDescending(item => item.AddedArcFID))
            {
                Arc before = topology.Arcs[attach.OriginalArcFID];
                Arc after = topology.Arcs[attach.AddedArcFID];
                Node addedNode = topology.Nodes[addedNodeFID];
                if (attach.SplitLineWasOnInternalPoint)
                {
                    if (!attach.BeforeSnappedVerticeLocation.IsNull())
                    {
                        // Restored vertices go after the shortened arc's points and before the
                        // added arc's points, putting them back in their original order.
                        before.InternalPoints.Add(attach.BeforeSnappedVerticeLocation);
                    }
                    if (!attach.AfterSnappedVerticeLocation.IsNull())
                    {
                        before.InternalPoints.Add(attach.AfterSnappedVerticeLocation);
                    }
                }
                if (after.InternalPoints != null)
                {
                    before.InternalPoints.AddRange(after.InternalPoints);
                }

                // The original arc takes back the end node the added arc had.
                topology.ReconnectArc(attach.OriginalArcFID, after.EndNode, false);
                topology.RemoveArc(attach.AddedArcFID, true);

                arcRemovedCallback?.Invoke(attach.AddedArcFID);
            }
            // The node is removed only after every arc attached to it has been rejoined.
            topology.RemoveNode(addedNodeFID, true);

            return true;
        }

        protected override bool UndoInternal()
        {
            UndoSelectionState();

            // The callback reports each added arc as it is removed.
            bool success = UnsplitArcs(_layer.Topology, _splitArcs, _newNodeFID, (id) => _layer.OnArcRemoved(id));
            if (!success)
            {
                return false;
            }
            _layer.OnNodeRemoved(_newNodeFID);
            return true;
        }
    }
}
