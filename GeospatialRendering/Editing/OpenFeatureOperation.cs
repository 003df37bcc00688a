/*
 * Opens one feature of an edit layer for editing as an undoable step. Apply throws
 * InvalidOperationException when a feature is already open. Otherwise it sets the open index and
 * opens the feature. Undo closes the feature and sets the index to -1.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class OpenFeatureOperation : EditOperation
    {
        public override string Description => "Open Feature";

        private EditLayer _layer;
        private int openFeature;

        public EditLayer Layer
        {
            get { return _layer; }
        }

        public OpenFeatureOperation(EditLayer editLayer, int featureId) : base(null)
        {
            _layer = editLayer;
            openFeature = featureId;
        }

        protected override bool ApplyInternal()
        {
            if (_layer.HasOpenFeature)
            {
                throw new InvalidOperationException();
            }

            _layer.SetOpenFeature(openFeature);
            _layer.Invalidate();
            _layer.OpenFeature.Open();
            return true;
        }

        protected override bool UndoInternal()
        {
            _layer.OpenFeature.Close();
            _layer.SetOpenFeature(-1);
            // IsAdding is cleared rather than restored, because Apply never records its earlier
            // value.
            _layer.IsAdding = false;
            _layer.Invalidate();
            return true;
        }
    }
}
