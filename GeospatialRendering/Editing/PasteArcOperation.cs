/*
 * Pastes a list of polylines into the topology as new arcs, each with its own newly created nodes.
 * Inner vertices become the arc's coordinates. Apply records every added arc and node FID. Undo
 * removes all the arcs and then all the nodes, highest FID first.
 */
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;

namespace Geospatial.Rendering.Editing
{
    public class PasteArcOperation : TopologyEditOperation
    {
        public const int FallbackToHitTest = -1;

        private IReadOnlyList<Polyline> _arcs;
        private List<int> _addedArcs;
        private List<int> _addedNodes;

        public override string Description => "Paste Arcs";

        public PasteArcOperation(TopologyEditLayer editLayer, IReadOnlyList<Polyline> arcs) : base(editLayer, null)
        {
            _arcs = arcs;
        }

        protected override bool ApplyInternal()
        {
            // Apply throws rather than returning false while an arc is open.
            if (_layer.OpenFeature != null)
                throw new InvalidOperationException("Cannot start a new arc when the currently open arc is has not been closed yet.");

            // Fresh lists on each apply keep a re-apply from carrying FIDs from an earlier run.
            _addedArcs = new List<int>();
            _addedNodes = new List<int>();

            // With nothing to paste, the lists stay empty, so undo of an empty paste does nothing.
            if (_arcs.Count == 0)
                return true;
            // Only the first item decides this. If it is a Polygon, every pasted item is treated
            // as closed, including plain polylines after it.
            bool closedArc = _arcs[0] is Polygon;
            var topo = _layer.Topology;

            for (int i = 0; i < _arcs.Count; i++)
            {
                var arc = _arcs[i];
                // Items with fewer than two vertices or zero length are skipped entirely, and no
                // nodes are added for them.
                if (arc.Count < 2 || arc.Length == 0)
                    continue;

                topo.AddNode(arc.First(), out int startNodeFID);
                int endNodeFID;
                if (closedArc)
                {
                    // A closed arc starts and ends on the same node, so that node is recorded
                    // once in _addedNodes.
                    endNodeFID = startNodeFID;
                }
                else
                {
                    topo.AddNode(arc.Last(), out endNodeFID);
                }

                _addedNodes.Add(startNodeFID);
                if (!closedArc)
                    _addedNodes.Add(endNodeFID);

                _layer.OnNodeAdded(startNodeFID);
                if (!closedArc)
                    _layer.OnNodeAdded(endNodeFID);

                List<Vectors.Point> coordinates = null;
                // Only interior vertices become coordinates. With 5 vertices, indices 1 to 3 give
                // 3 points; with exactly 2 vertices, coordinates stay null.
                if (arc.Count > 2)
                {
                    coordinates = new List<Vectors.Point>(arc.Count - 2);
                    for (int j = 1; j < arc.Count - 1; j++)
                    {
                        coordinates.Add(arc[j]);
                    }
                }

                topo.AddArc(startNodeFID, endNodeFID, coordinates, out int arcFID);
                _layer.OnArcAdded(arcFID);

                _addedArcs.Add(arcFID);
            }

            return true;
        }

        protected override bool UndoInternal()
        {
            var topo = _layer.Topology;

            // Arcs are removed before the nodes they were built on.
            foreach (int arcFID in _addedArcs.OrderDescending())
            {
                topo.RemoveArc(arcFID, true);
                _layer.OnArcRemoved(arcFID);
            }

            foreach (int nodeFID in _addedNodes.OrderDescending())
            {
                topo.RemoveNode(nodeFID, true);
                _layer.OnNodeRemoved(nodeFID);
            }

            return true;
        }
    }
}
