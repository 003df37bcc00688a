/*
 * Provides a base class for topology edits on a TopologyEditLayer, and an operation that moves the
 * selected control points. The base records the arc, node and control-point selections when an
 * operation is constructed, before it is applied, so derived undo methods can put them back with
 * UndoSelectionState. Its Set*Selection helpers make one feature the only selection of its kind
 * and clear the other two kinds. The translate operation moves every selected control point by a
 * vector, and undoes by moving by the negated vector.
 */
using Geospatial.GeometricShapes;
using Geospatial.SpatialIndexing;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
    public abstract class TopologyEditOperation : EditOperation
    {
        protected TopologyEditLayer _layer;
        /// <summary>
        /// Read through the layer on every access, so it follows the layer if its Topology is
        /// replaced.
        /// </summary>
        protected Topology _topo => _layer.Topology;
        protected Stack<SavedArc> _deletedArcs = new Stack<SavedArc>();
        protected Stack<SavedNode> _deletedNodes = new Stack<SavedNode>();
        protected Stack<SavedControlPoint> _deletedControlPoints = new Stack<SavedControlPoint>();

        protected Layers.SelectedSet _previouslySelectedArcs;
        protected Layers.SelectedSet _previouslySelectedNodes;
        protected Layers.SelectedSet _previouslySelectedControlPoints;

        /// <summary>
        /// Stack enumeration yields the most recently pushed item first.
        /// </summary>
        public IReadOnlyCollection<SavedNode> DeletedNodes => _deletedNodes;
        public IReadOnlyCollection<SavedArc> DeletedArcs => _deletedArcs;

        public TopologyEditOperation(TopologyEditLayer editLayer, HitTestArgs args = null) : base(args)
        {
            _layer = editLayer;
            _location = args;
            // The selection snapshot reflects the moment of construction, not the moment of apply.
            SaveSelectionState();
        }

        protected void SetArcSelection(int fid)
        {
            _layer.RenderLayer.ControlPointSelectedSet.Clear();
            _layer.RenderLayer.NodeSelectedSet.Clear();
            // If the set already holds exactly this FID it is left untouched, avoiding a
            // clear-and-add.
            if (_layer.RenderLayer.ArcSelectedSet.Count == 1 && _layer.RenderLayer.ArcSelectedSet.First() == fid)
                return;
            _layer.RenderLayer.ArcSelectedSet.Clear();
            _layer.RenderLayer.ArcSelectedSet.Add(fid);
        }

        /// <summary>
        /// The FID here goes into the control-point selection, so callers pass a control-point FID.
        /// </summary>
        protected void SetRegionSelection(int fid)
        {
            _layer.RenderLayer.ArcSelectedSet.Clear();
            _layer.RenderLayer.NodeSelectedSet.Clear();
            if (_layer.RenderLayer.ControlPointSelectedSet.Count == 1 && _layer.RenderLayer.ControlPointSelectedSet.First() == fid)
                return;
            _layer.RenderLayer.ControlPointSelectedSet.Clear();
            _layer.RenderLayer.ControlPointSelectedSet.Add(fid);
        }

        protected void SetNodeSelection(int fid)
        {
            _layer.RenderLayer.ArcSelectedSet.Clear();
            _layer.RenderLayer.ControlPointSelectedSet.Clear();
            if (_layer.RenderLayer.NodeSelectedSet.Count == 1 && _layer.RenderLayer.NodeSelectedSet.First() == fid)
                return;
            _layer.RenderLayer.NodeSelectedSet.Clear();
            _layer.RenderLayer.NodeSelectedSet.Add(fid);
        }

        protected void ClearAllSelection()
        {
            ClearAllSelection(_layer);
        }

        /// <summary>
        /// Static, so code holding only a layer can clear all three selections.
        /// </summary>
        public static void ClearAllSelection(TopologyEditLayer layer)
        {
            layer.RenderLayer.ArcSelectedSet.Clear();
            layer.RenderLayer.NodeSelectedSet.Clear();
            layer.RenderLayer.ControlPointSelectedSet.Clear();
        }

        private void SaveSelectionState()
        {
            _previouslySelectedArcs = new Layers.SelectedSet(_layer.RenderLayer.ArcSelectedSet);
            _previouslySelectedNodes = new Layers.SelectedSet(_layer.RenderLayer.NodeSelectedSet);
            _previouslySelectedControlPoints = new Layers.SelectedSet(_layer.RenderLayer.ControlPointSelectedSet);
        }

        protected void UndoSelectionState()
        {
            UndoSelectionState(_layer.RenderLayer.ArcSelectedSet, _previouslySelectedArcs);
            UndoSelectionState(_layer.RenderLayer.NodeSelectedSet, _previouslySelectedNodes);
            UndoSelectionState(_layer.RenderLayer.ControlPointSelectedSet, _previouslySelectedControlPoints);
        }

        /// <summary>
        /// The live set object is kept and only its contents are replaced, so anything holding a
        /// reference to it sees the restored elements.
        /// </summary>
        private void UndoSelectionState(Layers.SelectedSet original, Layers.SelectedSet previous)
        {
            original.Clear();
            foreach (var item in previous.Elements)
            {
                original.Add(item);
            }
        }

    }

    public class TranslateSelectedControlPointsOperation : TopologyEditOperation
    {
        private Vector _delta;

        public override string Description => "Move Node";

        public TranslateSelectedControlPointsOperation(TopologyEditLayer editLayer, HitTestArgs args, Vector delta) : base(editLayer, args)
        {
            _delta = delta;
        }

        protected override bool ApplyInternal()
        {
            TranslateSelection(_delta);
            return true;
        }

        protected override bool UndoInternal()
        {
            // Undo restores the construction-time selection and then translates that set. It
            // matches apply when the selection was the same at construction and at apply.
            UndoSelectionState();
            // A delta of (3, -2) is undone by moving each point by (-3, 2).
            TranslateSelection(_delta.Negate());
            return true;
        }

        private void TranslateSelection(Vector delta)
        {
            // Reads the selection at call time rather than a stored list of FIDs.
            foreach (var item in _layer.RenderLayer.ControlPointSelectedSet.Elements)
            {
                var point = _layer.Topology.RegionControlPoints[item];
                _layer.Topology.UpdateControlPointPoint(item, point.Translate(delta));
            }
        }
    }
}
