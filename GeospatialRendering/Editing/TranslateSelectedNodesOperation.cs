/*
 * Moves the selected topology nodes by a fixed delta as one undoable operation. When exactly one
 * node is selected and the drop point hits another node or an arc, it merges that node into the
 * hit instead. Apply tries a node-to-node merge first, then a node-to-arc merge, which splits the
 * hit arcs at a new node and merges into it, and falls back to translating every selected node.
 * Translation also drops an arc's first or last internal point when the node lands within
 * duplicate tolerance of it, recording it so undo can put it back.
 */
using Geospatial.DataStructures;
using Geospatial.Helpers;
using Geospatial.Rendering.Layers;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;
using Utility.Logging;
using Utility.Maths;
using Vector = Geospatial.Vectors.Vector;
using Logger = Microsoft.Extensions.Logging.ILogger;

namespace Geospatial.Rendering.Editing
{
	public class TranslateSelectedNodesOperation : TopologyEditOperation
	{
		/// <summary>
		/// Offset applied on apply and negated on undo.
		/// </summary>
		private Vector _delta;
		/// <summary>
		/// Nodes moved by the last apply; undo moves each one back.
		/// </summary>
		private CompactList<int> _translatedNodes;
		/// <summary>
		/// Snapshots of merged-away nodes with their original arc connections.
		/// </summary>
		private CompactList<SavedNode> _combinedNodes;
		/// <summary>
		/// Set when the merge went through split arcs, so undo must also rejoin the arcs.
		/// </summary>
		private bool _combinedNodeWithArc;
		private int _addedNodeFID;
		private CompactList<SplitArcOperation.SplitArcResult> _splitArcs;
		public override string Description => "Move Node";
		/// <summary>
		/// For each moved node, the arc connections whose neighbouring internal point was absorbed
		/// by the move.
		/// </summary>
		private Dictionary<int, List<NodeArcConnection>> _nodesMergedWithEndPoint = new();

		public TranslateSelectedNodesOperation(TopologyEditLayer editLayer, HitTestArgs location, Vector delta) : base(editLayer, location)
		{
			_delta = delta;
		}

		protected override bool ApplyInternal()
		{
			TranslateOrCombineSelection();
			return true;
		}

		protected override bool UndoInternal()
		{
			UndoTranslateOrCombineSelection();
			UndoSelectionState();
			return true;
		}

		private void TranslateOrCombineSelection()
		{
			// Cleared at the start of each apply, so undo only reverses this run's changes.
			_deletedNodes.Clear();
			_translatedNodes.Clear();
			_combinedNodes.Clear();
			// Merging is tried only for a single selected node; with several selected, all are
			// translated.
			if (_previouslySelectedNodes.Count == 1)
			{
				int selectedNodeFID = _previouslySelectedNodes.First();
				// A hit on a different node is tried first; if that merge is refused, an arc hit
				// is tried next.
				if (_layer.RenderLayer.HitTestNode(_location, out int hitNodeFID)
					&& hitNodeFID != selectedNodeFID
					&& MergeNodeIntoNode(selectedNodeFID, hitNodeFID))
				{
					return;
				}

				if (_layer.RenderLayer.HitTestArcs(_location, out _, out var hitArcs)
					&& MergeNodeIntoArc(selectedNodeFID, hitArcs))
				{
					return;
				}
			}
			// Fallback path: every selected node is moved by the delta.
			foreach (int nodeIdx in _previouslySelectedNodes.Elements)
			{
				//want to store the initial tarnslation vector, so that we can undo it properly
				TranslateNode(nodeIdx);
				_translatedNodes.Add(nodeIdx);
			}
		}

		private void UndoTranslateOrCombineSelection()
		{
			// The arc path undoes its own node merge, so the translation and combine lists are
			// skipped.
			if (_combinedNodeWithArc)
			{
				UndoCombineArc();
				return;
			}
			foreach (int nodeIdx in _translatedNodes)
			{
				UndoTranslateNode(nodeIdx);
			}
			foreach (SavedNode combinedNode in _combinedNodes)
			{
				UndoCombineNode(combinedNode);
			}
		}

		private void TranslateNode(int nodeIdx)
		{
			Node node = _layer.Topology.Nodes[nodeIdx];
			Vectors.Point newPos = node.Point.Translate(_delta);
			foreach (NodeArcConnection nodeArcConnection in _layer.Topology.Nodes[nodeIdx].Arcs)
			{
				Arc arc = _layer.Topology.Arcs[nodeArcConnection.ArcID];
				// Arcs with no internal points have nothing to absorb.
				if (arc.InternalPointCount == 0)
				{
					continue;
				}
				if(nodeArcConnection.IsStart)
				{
					// The tolerance scales with the window's cell size; a start-side point within
					// it is removed and recorded.
					if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(arc.InternalPoints[0], newPos, _location.Window.CellSize))
					{
						arc.InternalPoints.RemoveAt(0);
						_nodesMergedWithEndPoint.TryAdd(nodeIdx, new List<NodeArcConnection>());
						_nodesMergedWithEndPoint[nodeIdx].Add(nodeArcConnection);
						continue;
					}
				}
				if(!nodeArcConnection.IsStart)
				{
					// End connections check the arc's last internal point.
					var lastPoint = arc.InternalPoints[^1];
					if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(lastPoint, newPos, _location.Window.CellSize))
					{
						arc.InternalPoints.RemoveAt(arc.InternalPointCount - 1);
						_nodesMergedWithEndPoint.TryAdd(nodeIdx, new List<NodeArcConnection>());
						_nodesMergedWithEndPoint[nodeIdx].Add(nodeArcConnection);
					}
				}
			}
			_layer.Topology.MoveNode(nodeIdx, newPos);
		}

		private void UndoTranslateNode(int nodeIdx)
		{
			Node node = _layer.Topology.Nodes[nodeIdx];
			// Each absorbed point is reinserted at the node's current position, at the recorded
			// end of its arc, and the record is removed.
			if (_nodesMergedWithEndPoint.TryGetValue(nodeIdx, out var arcsMergedWithNode))
			{
				foreach (var arcMergedWithNodeConnection in arcsMergedWithNode)
				{
					Arc arcMergedWithNode = _layer.Topology.Arcs[arcMergedWithNodeConnection.ArcID];
					if (arcMergedWithNodeConnection.IsStart)
					{
						arcMergedWithNode.InternalPoints.Insert(0, node.Point);
					}
					else
					{
						arcMergedWithNode.InternalPoints.Add(node.Point);
					}
				}
				_nodesMergedWithEndPoint.Remove(nodeIdx);
			}
			// Moving by the negated delta returns the node to its earlier position.
			_layer.Topology.MoveNode(nodeIdx, node.Point.Translate(_delta.Negate()));
		}

		private bool MergeNodeIntoNode(int removeNodeIdx, int survivingNodeIdx)
		{
			Node removeNode = _layer.Topology.Nodes[removeNodeIdx];
			Node survivingNode = _layer.Topology.Nodes[survivingNodeIdx];
			// The snapshot copies the arc list, so the original connections are kept for undo.
			SavedNode savedNode = new SavedNode(removeNodeIdx, new Node(removeNode.Point)
			{
				Arcs = new List<NodeArcConnection>(removeNode.Arcs)
			});
			// Nothing is changed when the topology refuses the merge.
			if (!EditableTopology.CanMergeNodes(_layer.Topology, removeNodeIdx, survivingNodeIdx))
			{
				return false;
			}
			for (int i = 0; i < removeNode.Arcs.Count; i--, i++)
			{
				NodeArcConnection connection = removeNode.Arcs[i];
				//disconnected and connects to new node
				_layer.Topology.ReconnectArc(connection.ArcID, survivingNodeIdx, connection.IsStart);
			}
			CompactList<int> nodesToDelete = new CompactList<int>();
			// Distinct ids, highest first, so an arc attached at both ends is examined once.
			List<int> connectedArcIdxs = survivingNode.Arcs.Select(item => item.ArcID).OrderByDescending(item => item).DistinctBy(item => item).ToList();
			foreach (var connectedArcIdx in connectedArcIdxs)
			{
				Arc connectedArc = _layer.Topology.Arcs[connectedArcIdx];
				//if the arc has two points (none internal) and is a polygon, delete it
				if (connectedArc.InternalPointCount == 0 && connectedArc.StartNode == connectedArc.EndNode)
				{
					nodesToDelete.Add(connectedArc.StartNode);
					DeleteArcsOperation.TryDeleteArc(connectedArcIdx, _layer,
						in _deletedArcs, in _deletedNodes,
						in _deletedControlPoints, false, false);
				}
			}
			// Count taken before deleting; the check below expects at least one more deleted node.
			int nodeStackCount = _deletedNodes.Count;
			nodesToDelete.Add(removeNodeIdx);
			DeleteNodesOperation.TryDeleteNodes(nodesToDelete,_layer, _deletedNodes, _deletedArcs, false);
			_combinedNodes.Add(savedNode);
			if (_deletedNodes.Count < nodeStackCount + 1)
			{
				throw new InvalidOperationException($"The node did not delete properly when combining. This is an error.");
			}
			return true;
		}
		private bool MergeNodeIntoArc(int nodeIdx, IList<Vectors.FeatureSegmentSubset> hitArcs)
		{
			foreach (var seg in hitArcs)
			{
				if (!EditableTopology.CanMergeNodeIntoArc(_layer.Topology, _location.QueryPoint, nodeIdx, seg.Fid))
				{
					return false;
				}
			}
			// Splitting creates a node at the hit location and records the split arcs for undo.
			if (!SplitArcOperation.SplitArc(_layer.Topology, _location, hitArcs, out _addedNodeFID, out _splitArcs))
			{
				return false;
			}
			_layer.OnNodeAdded(_addedNodeFID);
			SplitArcOperation.NotifyArcsAdded(_layer, _splitArcs);
			bool combined = MergeNodeIntoNode(nodeIdx, _addedNodeFID);
			// If merging into the new node fails, the split is reversed and the node removal
			// reported, so the topology is left as it was.
			if (!combined)
			{
				SplitArcOperation.UnsplitArcs(_layer.Topology, _splitArcs, _addedNodeFID, _layer.OnArcRemoved);
				_layer.OnNodeRemoved(_addedNodeFID);
				return false;
			}
			_combinedNodeWithArc = true;
			return true;
		}

		private bool UndoCombineArc()
		{
			// This path made a single merge, so there is exactly one saved node.
			UndoCombineNode(_combinedNodes[0]);
			SplitArcOperation.UnsplitArcs(_layer.Topology, _splitArcs, _addedNodeFID, _layer.OnArcRemoved);
			_layer.OnNodeRemoved(_addedNodeFID);
			return true;
		}
		private void UndoCombineNode(SavedNode combinedNode)
		{
			// Deleted nodes and arcs are restored first, so the original node's arcs can be
			// reconnected to it.
			DeleteNodesOperation.UndoDeleteNodes(_deletedNodes, _layer);
			DeleteArcsOperation.UndoDeleteArcs(_deletedArcs, _deletedControlPoints, _layer);
			for (int i = 0; i < combinedNode.OriginalNode.Arcs.Count; i++)
			{
				NodeArcConnection connection = combinedNode.OriginalNode.Arcs[i];
				//disconnected and connects to new node
				_layer.Topology.ReconnectArc(connection.ArcID, combinedNode.FID, connection.IsStart);
			}
		}
	}
}
