/*
 * Removes arcs from a topology edit layer and records them on stacks so they can be reinserted at
 * their original indices. Deletion can also remove end nodes that are left with no arcs, and one
 * control point of an adjoining region. These static helpers are shared by the other delete
 * operations, which pass in their own stacks. Undo first restores control points, then pops arcs
 * in reverse order of removal.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors.Topology;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Holds an arc's index and its arc object, so UndoDeleteArc can reinsert it at the same FID.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{ToString(),nq}")]
    public struct SavedArc
    {
        public int FID;
        public Arc OriginalArc;

        /// <summary>
        /// An FID of -1 marks "no arc". IsNull treats any negative FID as empty.
        /// </summary>
        public static SavedArc NullSavedArc => new SavedArc(-1, null!);

        public SavedArc(int fid, Arc originalArc)
        {
            this.FID = fid;
            this.OriginalArc = originalArc;
        }

        public bool IsNull()
        {
            return this.FID < 0;
        }

        public override string ToString()
        {
            return $"FID: {this.FID}, ARC: {this.OriginalArc}";
        }
    }

    public class DeleteArcsOperation : TopologyEditOperation
    {
        /// <summary>
        /// The indices are copied so that later changes to the caller's list do not affect this
        /// operation.
        /// </summary>
        IList<int> _arcIndices;

        public DeleteArcsOperation(TopologyEditLayer editLayer, IList<int> arcIndices) : base(editLayer)
        {
            this._arcIndices = new List<int>(arcIndices);
        }

        public override string Description => throw new NotImplementedException();

        protected override bool ApplyInternal()
        {
            ClearAllSelection();

            // Clearing the stacks keeps a repeated apply from undoing records left over from an
            // earlier run.
            _deletedArcs.Clear();
            _deletedControlPoints.Clear();

            this.DeleteArcs();

            return true;
        }

        private void DeleteArcs()
        {
            DeleteArcs(_arcIndices, _layer, in _deletedArcs, in _deletedNodes, in _deletedControlPoints);
        }

        /// <summary>
        /// Removes each listed arc, then tries to delete the nodes those arcs touched. It returns
        /// at once on an empty list.
        /// </summary>
        public static void DeleteArcs(IEnumerable<int> arcIndices, TopologyEditLayer layer, in Stack<SavedArc> deletedArcs,
            in Stack<SavedNode> deletedNodes, in Stack<SavedControlPoint> deletedControlPoints,
            bool tryDeleteEndingNodes = true, bool tryDeletingDupedControlPoints = true)
        {
            if(arcIndices.Count() == 0)
            {
                return;
            }

            // End nodes are gathered before any removal, while each arc's start and end node can
            // still be read at its index. Duplicates are skipped.
            var connectedNodesFID = new List<int>();
            foreach (var fid in arcIndices)
            {
                var arc = layer.Topology.Arcs[fid];
                if (!connectedNodesFID.Contains(arc.StartNode))
                {
                    connectedNodesFID.Add(arc.StartNode);
                }
                if (!connectedNodesFID.Contains(arc.EndNode))
                {
                    connectedNodesFID.Add(arc.EndNode);
                }
            }

            // Arcs are removed from the highest index down. An earlier removal therefore never
            // shifts an index that is still waiting to be removed.
            foreach(var fid in arcIndices.OrderByDescending(i => i))
            {
                // Per-arc node deletion is turned off here. Nodes are handled once below, after
                // every arc is gone.
                TryDeleteArc(fid, layer, in deletedArcs, in deletedNodes, in deletedControlPoints, false, tryDeletingDupedControlPoints);
            }

            if(tryDeleteEndingNodes)
            {
                // A value of -1 means an arc end with no node. A node is only removed if no arcs
                // remain on it, because arc merging is turned off.
                foreach(var fid in connectedNodesFID.OrderByDescending(node => node))
                {
                    if(fid == -1)
                    {
                        continue;
                    }
                    DeleteNodesOperation.TryDeleteNode(fid, layer, in deletedNodes, null, false);
                }
            }
        }

        /// <summary>
        /// Removes one arc and pushes it for undo. It can then try its end nodes, and the single
        /// control point of the region on RegionB, or on RegionA when RegionB is -1.
        /// </summary>
        public static void TryDeleteArc(int fid, TopologyEditLayer layer, in Stack<SavedArc> deletedArcs,
            in Stack<SavedNode> deletedNodes, in Stack<SavedControlPoint> deletedControlPoints,
            bool tryDeleteEndingNodes = true, bool tryDeletingDupedControlPts = true)
        {
            var topo = layer.Topology;
            var arc = topo.Arcs[fid];

            int endNode1 = arc.StartNode;
            int endNode2 = arc.EndNode;
            // The ends are copied before RemoveArc and ordered, so the higher node index is tried
            // first. For a loop arc where both ends are the same node, that node is tried only
            // once.
            int min = endNode1 < endNode2 ? endNode1 : endNode2;
            int max = endNode1 > endNode2 ? endNode1 : endNode2;
            topo.RemoveArc(fid);
            layer.OnArcRemoved(fid);
            deletedArcs.Push(new SavedArc(fid, arc));

            if (tryDeleteEndingNodes)
            {
                DeleteNodesOperation.TryDeleteNode(max, layer, in deletedNodes, null, false);
                if (max != min)
                {
                    DeleteNodesOperation.TryDeleteNode(min, layer, in deletedNodes, null, false);
                }
            }

            if(tryDeletingDupedControlPts)
            {
                var ctrlRegion = arc.RegionB != -1 ? arc.RegionB : arc.RegionA;
                if (ctrlRegion < 0)
                {
                    return;
                }

                // The region's current ControlPointIndex is deleted only if the region has at
                // least one control point. It returns early when both region sides are -1.
                var region = layer.Topology.CompletedRegions[ctrlRegion];
                if (region.ControlPointIndices.Count == 0)
                {
                    return;
                }

                var ctrlPt = region.ControlPointIndex;
                DeleteControlPointsOperation.DeleteControlPoint(layer, ctrlPt, in deletedControlPoints);
            }

            return;
        }


        /// <summary>
        /// Reinserts an arc at fid.
        /// </summary>
        private static void UndoDeleteArc(int fid, Arc arc, TopologyEditLayer layer)
        {
            layer.Topology.InsertArc(fid, arc);
            layer.OnArcInserted(fid);
        }

        public void UndoDeleteArcs()
        {
            UndoDeleteArcs(_deletedArcs, _deletedControlPoints, _layer);
        }

        /// <summary>
        /// Control points are restored before arcs. Arcs pop in reverse order of removal, which is
        /// ascending index. For example, if 7 and then 3 were removed, 3 is reinserted first and
        /// then 7, and each lands at its original FID.
        /// </summary>
        public static void UndoDeleteArcs(Stack<SavedArc> deletedArcs, Stack<SavedControlPoint> deletedControlPoints, TopologyEditLayer layer)
        {
            DeleteControlPointsOperation.UndoDeleteControlPoints(layer, deletedControlPoints);

            while (deletedArcs.Count > 0)
            {
                var arc = deletedArcs.Pop();
                UndoDeleteArc(arc.FID, arc.OriginalArc, layer);
            }
        }

        /// <summary>
        /// Nodes are reinserted before arcs, then the saved selection is restored.
        /// </summary>
        protected override bool UndoInternal()
        {
            DeleteNodesOperation.UndoDeleteNodes(_deletedNodes, _layer);
            this.UndoDeleteArcs();
            UndoSelectionState();
            return true;
        }
    }
}
