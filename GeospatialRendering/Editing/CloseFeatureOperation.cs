/*
 * Closes the edit layer's open feature as an undoable step. Apply throws InvalidOperationException
 * when no feature is open. Otherwise it records the open index and the IsAdding flag. For an
 * editable point collection it also saves a copy of the selected points before clearing them. It
 * then closes the feature, sets the open index to -1 and clears IsAdding. Undo puts back the flag
 * and index, reopens the feature and copies the saved selection into it.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class CloseFeatureOperation : EditOperation
    {
        public override string Description => "Close feature";

        private EditLayer _layer;

        private int _openFeature;
        private bool _isAdding;
        private SelectedSet _cachedOpenFeatureSelection;

        public EditLayer Layer
        {
            get { return _layer; }
        }

        public CloseFeatureOperation(EditLayer editLayer) : base(null)
        {
            _layer = editLayer;
        }

        protected override bool ApplyInternal()
        {
            if (!_layer.HasOpenFeature)
            {
                throw new InvalidOperationException();
            }

            // These are read before SetOpenFeature(-1) below wipes them, so that Undo can reopen
            // the same feature in the same adding state.
            _openFeature = _layer.OpenFeatureIndex;
            _isAdding = _layer.IsAdding;

            if (_layer.OpenFeature is IEditablePointCollection pc)
            {
                // A copy is taken because the live set is cleared on the next line; keeping a
                // reference would leave Undo with an empty set.
                _cachedOpenFeatureSelection = new SelectedSet(pc.SelectedPoints);
                
                pc.SelectedPoints.Clear();
            }

            _layer.OpenFeature.Close();
            _layer.SetOpenFeature(-1);
            _layer.IsAdding = false;
            _layer.Invalidate();
            return true;
        }

        protected override bool UndoInternal()
        {
            _layer.IsAdding = _isAdding;
            // The index is set before Open is called because OpenFeature is looked up through it.
            _layer.SetOpenFeature(_openFeature);
            _layer.OpenFeature.Open();

            if (_layer.OpenFeature is IEditablePointCollection pc)
            {
                pc.SelectedPoints.Clear();

                foreach (var element in _cachedOpenFeatureSelection.Elements)
                {
                    pc.SelectedPoints.Add(element);
                }
            }

            _layer.Invalidate();
            return true;
        }
    }
}
