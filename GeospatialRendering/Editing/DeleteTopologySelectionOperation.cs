using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors.Rendering;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
    public class DeleteTopologySelectionOperation : TopologyEditOperation
    {
        IList<int> _selectedCtrlPts;
        IList<int> _selectedArcs;
        IList<int> _selectedNodes;

        DeleteControlPointsOperation _deleteCtrlPtsOp;
        DeleteArcsOperation _deleteArcsOp;
        DeleteNodesOperation _deleteNodesOp;

        /// <summary>
        /// The selected sets are copied to lists here, because ApplyInternal and the child
        /// operations clear the selection before anything is deleted.
        /// </summary>
        public DeleteTopologySelectionOperation(TopologyEditLayer editLayer, HitTestArgs args) :
            base(editLayer, args)
        {
            _selectedCtrlPts = editLayer.RenderLayer.ControlPointSelectedSet.Elements.ToList();
            _selectedArcs = editLayer.RenderLayer.ArcSelectedSet.Elements.ToList();
            _selectedNodes = editLayer.RenderLayer.NodeSelectedSet.Elements.ToList();
        }

        public override string Description => "Delete Topology Selected Features";

        protected override bool ApplyInternal()
        {
            // Control points go first, because removing them can also remove arcs and nodes. The
            // arc and node indices below are then remapped against that result.
            _deleteCtrlPtsOp = new DeleteControlPointsOperation(_layer, _selectedCtrlPts);
            _deleteCtrlPtsOp.Apply();

            List<int> deletedArcIndices = new List<int>();
            foreach (int arcFid in _selectedArcs)
            {
                bool isArcDeleted = false;
                int nFeaturesDeleted = 0;

                // An arc this step already removed is dropped. Any other arc moves down by one for
                // each removed arc with a smaller FID. For example, if arcs 4 and 7 were removed,
                // a selected arc 10 becomes 8.
                foreach (SavedArc deletedArc in _deleteCtrlPtsOp.DeletedArcs)
                {
                    if (deletedArc.FID == arcFid)
                    {
                        isArcDeleted = true;
                        break;
                    }
                    if (deletedArc.FID < arcFid)
                    {
                        nFeaturesDeleted++;
                    }
                }

                if (!isArcDeleted)
                {
                    deletedArcIndices.Add(arcFid - nFeaturesDeleted);
                }
            }

            _deleteArcsOp = new DeleteArcsOperation(_layer, deletedArcIndices);
            _deleteArcsOp.Apply();


            // Node indices are remapped twice. The first pass accounts for nodes removed by the
            // control-point step, and the second for nodes removed by the arc step.
            var updatedIndicies = UpdateNodeIndices(_selectedNodes, _deleteCtrlPtsOp.DeletedNodes);
            var finalIndices = UpdateNodeIndices(updatedIndicies, _deleteArcsOp.DeletedNodes);

            _deleteNodesOp = new DeleteNodesOperation(_layer, finalIndices);
            _deleteNodesOp.Apply();

            return true;
        }

        /// <summary>
        /// Uses the same remapping as the arc loop. Nodes that appear in deletedNodes are dropped,
        /// and the rest move down by the count of deleted nodes with a lower FID. The result comes
        /// out in ascending order.
        /// </summary>
        private List<int> UpdateNodeIndices(IList<int> selectedNodes, IReadOnlyCollection<SavedNode> deletedNodes)
        {
           
            List<int> localUpdatedIndices = new List<int>();
            foreach(var nodeFid in selectedNodes.OrderBy(node => node))
            {
                bool isNodeDeleted = false;
                int nFeaturesDeleted = 0;
                foreach(SavedNode deletedNode in deletedNodes)
                {
                    if(deletedNode.FID == nodeFid)
                    {
                        isNodeDeleted = true;
                        break;
                    }
                    if(deletedNode.FID < nodeFid)
                    {
                        nFeaturesDeleted++;
                    }
                }
                if(!isNodeDeleted)
                {
                    localUpdatedIndices.Add(nodeFid - nFeaturesDeleted);
                }
            }
            return localUpdatedIndices;
        }

        /// <summary>
        /// Children are undone in reverse order of application, so each one restores indices that
        /// match the state it originally saw.
        /// </summary>
        protected override bool UndoInternal()
        {
            _deleteNodesOp.Undo();
            _deleteArcsOp.Undo();
            _deleteCtrlPtsOp.Undo();
            return true;
        }
    }
}
