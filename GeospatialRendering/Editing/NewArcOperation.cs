/*
 * Starts a new open arc from a start node and makes it the layer's open, selected feature. The
 * start node comes from the first source available: an explicit override FID, an existing node hit
 * near the query point, or a node created at the query point. Undo restores the saved selection,
 * removes the arc, and removes the node only when this operation created it. It then closes and
 * clears the open feature.
 */
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility;
using Utility.Memory;

namespace Geospatial.Rendering.Editing
{
    public class NewArcOperation : TopologyEditOperation
    {
        /// <summary>
        /// Sentinel meaning no start node was supplied, so apply falls back to hit-testing at the
        /// query point.
        /// </summary>
        public const int FallbackToHitTest = -1; 

        private int _arcFID;
        private int _nodeFID;
        private int _overrideStartNodeFID = FallbackToHitTest;
        private bool _addedNode = false;
        public override string Description => "Add Arc";

        public NewArcOperation(TopologyEditLayer editLayer, HitTestArgs args, int overrideStartNodeFID = FallbackToHitTest) : base(editLayer, args)
        {
            _overrideStartNodeFID = overrideStartNodeFID;
        }

        protected override bool ApplyInternal()
        {
            // Apply throws rather than returning false while another arc is still open.
            if (_layer.OpenFeature != null)
                throw new InvalidOperationException("Cannot start a new arc when the currently open arc is has not been closed yet.");

            // The hit-test radius is six window cells. With a CellSize of 2, any node within 12
            // map units is reused.
            if (_overrideStartNodeFID != FallbackToHitTest)
                _nodeFID = _overrideStartNodeFID;
            else if (_topo.HitTestNode(_location.QueryPoint, 6 * _location.Window.CellSize, out var fid))
                _nodeFID = fid;
            else
            {
                _topo.AddNode(_location.QueryPoint, out _nodeFID);
                _layer.OnNodeAdded(_nodeFID);

                _addedNode = true;
            }

            // The arc gets only its start node: the end node is -1 and there are no coordinates
            // yet.
            _topo.AddArc(_nodeFID, -1, null, out _arcFID);
            _layer.OnArcAdded(_arcFID);

            _layer.SetOpenFeature(_arcFID);
            _layer.OpenFeature.Open();
            _layer.IsAdding = true;
            SetArcSelection(_arcFID);

            return true;
        }

        protected override bool UndoInternal()
        {
            UndoSelectionState();

            _topo.RemoveArc(_arcFID, true);
            _layer.OnArcRemoved(_arcFID);

            // A reused node, whether hit-tested or given as an override, stays in the topology.
            if (_addedNode)
            {
                _topo.RemoveNode(_nodeFID, true);
                _layer.OnNodeRemoved(_nodeFID);
            }

            _layer.OpenFeature.Close();
            _layer.SetOpenFeature(-1);
            _layer.IsAdding = false;

            return true;
        }
    }
}
