/*
 * Deletes nodes from a topology edit layer so they can be undone. A node with no arcs is simply
 * removed. A node joining exactly two different arcs is removed by merging those arcs into one.
 * Each removal is pushed as a SavedNode. For a merge, that record also describes the surviving
 * arc, so undo can cut the arc back and reconnect it. Deletion runs from the highest index down,
 * and undo pops in reverse order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Geospatial.Vectors.Topology;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// SurvivedArc stays null unless the node was removed by a merge. In that case,
    /// SurvivedArcCount is the surviving arc's internal point count before the merge.
    /// SurvivedArcReconnectedStart tells whether the node was at that arc's start.
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{ToString(),nq}")]
    public struct SavedNode
    {
        public int FID;
        public Node OriginalNode;
        public SavedArc SurvivedArc;
        public int SurvivedArcCount;
        public bool SurvivedArcReconnectedStart;

        public SavedNode(int fid, Node originalNode)
        {
            SurvivedArcCount = 0;
            SurvivedArcReconnectedStart = false;
            FID = fid;
            OriginalNode = originalNode;
            SurvivedArc = SavedArc.NullSavedArc;
        }

        public override string ToString()
        {
            return $"FID: {this.FID}, NODE: {this.OriginalNode}";
        }
    }

    public class DeleteNodesOperation : TopologyEditOperation
    {
        IList<int> _nodeIndices;

        public DeleteNodesOperation(TopologyEditLayer editLayer, IList<int> nodeIndices) : base(editLayer)
        {
            _nodeIndices = new List<int>(nodeIndices);
        }

        public override string Description => "Delete node";


        protected override bool ApplyInternal()
        {
            ClearAllSelection();

            _deletedNodes.Clear();
            TryDeleteNodes();

            return true;
        }

        private void TryDeleteNodes()
        {
            TryDeleteNodes(_nodeIndices, _layer, in _deletedNodes, in _deletedArcs);
        }

        /// <summary>
        /// Descending order keeps the remaining indices valid while nodes before them are removed.
        /// </summary>
        public static void TryDeleteNodes(IEnumerable<int> nodeIndices, TopologyEditLayer layer,
            in Stack<SavedNode> deletedNodes, in Stack<SavedArc> deletedArcs,
            bool combineArcsIfOnlyTwoConnectToNode = true)
        {
            foreach(var fid in nodeIndices.OrderByDescending(i => i))
            {
                TryDeleteNode(fid, layer, in deletedNodes, in deletedArcs, combineArcsIfOnlyTwoConnectToNode);
            }
        }

        /// <summary>
        /// An FID of -1 is ignored. A node with arcs is left alone unless it has exactly two and
        /// merging is allowed.
        /// </summary>
        public static void TryDeleteNode(int fid, TopologyEditLayer editLayer,
            in Stack<SavedNode> deletedNodes, in Stack<SavedArc> deletedArcs,
            bool combineArcsIfOnlyTwoConnectToNode = true)
        { 
            if(fid == -1)
            {
                return;
            }
            var topo = editLayer.Topology;
            var node = topo.Nodes[fid];

            var savedNode = new SavedNode(fid, node);

            if(node.Arcs.Count > 0)
            {
                    // We can't delete a node if arcs reamin connected to it
                    // unless we can simplify the geometry by merging the two arcs
                    if(node.Arcs.Count != 2 || !combineArcsIfOnlyTwoConnectToNode)
                    {
                        return;
                    }
                    var arc1 = node.Arcs[0];
                    var arc2 = node.Arcs[1];

                    var arc1Index = arc1.ArcID;
                    var arc2Index = arc2.ArcID;

                    if(arc1Index == arc2Index)
                    {
                        // Never delete an arc that both starts and ends on the same node.
                        return;
                    }

                    var arc1Data = topo.Arcs[arc1Index];
                    // The count is read before MergeArcs changes the arc, so undo knows how many
                    // of the merged points belonged to arc1.
                    int internalPointCount = arc1Data.InternalPoints?.Count ?? 0;

                    topo.MergeArcs(fid);

                    var currCount = deletedNodes.Count;
                    // Removing arc2 with end-node deletion turned on is expected to remove exactly
                    // this node, now left without arcs. Control points are not touched.
                    DeleteArcsOperation.TryDeleteArc(arc2Index, editLayer, in deletedArcs, in deletedNodes, null, true, false);
                    if(deletedNodes.Count != currCount + 1)
                    {
                        throw new InvalidOperationException("The DeleteArcOperation should have only deleted one node, " +
                            "the node that WE are currently deleting.");
                    }
                    // SavedNode is a struct. It is popped, changed and pushed back so that the
                    // stored copy carries the merge data.
                    var deletedNode = deletedNodes.Pop();

                    // If arc2 had the lower index, removing it shifted arc1 down by one. For
                    // example, with arc1 at 5 and arc2 at 3, the surviving arc is now at 4.
                    deletedNode.SurvivedArc = new SavedArc(arc2Index < arc1Index ? arc1Index - 1 : arc1Index, arc1Data);
                    deletedNode.SurvivedArcCount = internalPointCount;
                    deletedNode.SurvivedArcReconnectedStart = arc1.IsStart;

                    deletedNodes.Push(deletedNode);
            }
            else
            {
                topo.RemoveNode(fid);
                editLayer.OnNodeRemoved(fid);
                deletedNodes.Push(savedNode);
            }
        }

        protected override bool UndoInternal()
        {
            UndoDeleteNodes(this._deletedNodes, this._layer);
            // No control-point stack is passed here. UndoDeleteControlPoints stops at once on
            // null.
            DeleteArcsOperation.UndoDeleteArcs(_deletedArcs, null!, _layer);

            UndoSelectionState();
            return true;
        }

        public static void UndoDeleteNodes(Stack<SavedNode> deletedNodes, TopologyEditLayer layer)
        {
            while (deletedNodes.Count > 0)
            {
                var node = deletedNodes.Pop();
                UndoDeleteNode(node, layer);
            }
        }

        /// <summary>
        /// Reinserts the node at its old FID. After a merge, it also trims the saved arc object
        /// back to its own points and reattaches that arc end to the node.
        /// </summary>
        private static void UndoDeleteNode(SavedNode node, TopologyEditLayer layer)
        {
            layer.Topology.InsertNode(node.FID, node.OriginalNode.Point);
            layer.OnNodeInserted(node.FID);

            if(node.SurvivedArc.IsNull())
            {
                return;
            }
            var arc = node.SurvivedArc.OriginalArc;
            if(node.SurvivedArcReconnectedStart)
            {
                // When the node was at the arc's start, its own points are the last N. For
                // example, with 8 points and a count of 3, indices 5 to 7 are kept. Otherwise the
                // first N are kept.
                var survivedPiece = arc.InternalPoints.GetRange(arc.InternalPointCount - node.SurvivedArcCount, node.SurvivedArcCount);
                arc.SetPoints(survivedPiece);
            }
            else
            {
                var survivedPiece = arc.InternalPoints.GetRange(0, node.SurvivedArcCount);
                arc.SetPoints(survivedPiece);
            }
            layer.Topology.ReconnectArc(node.SurvivedArc.FID, node.FID, node.SurvivedArcReconnectedStart);
        }
    }
}
