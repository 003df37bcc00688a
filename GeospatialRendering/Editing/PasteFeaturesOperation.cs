/*
 * Adds a fixed list of features through caller-supplied delegates as one undoable edit. Apply
 * passes each feature and its position to addFeature and stores the index it returns. Undo walks
 * the features from last to first and hands each one, with its stored index, to removeFeature.
 */
namespace Geospatial.Rendering.Editing
{
    public class PasteFeaturesOperation<T> : EditOperation
    {
        private readonly T[] _features;
        private readonly int[] _addedIndices;

        public override string Description => "Paste Features";

        private Func<T, int, int> _addFeature;
        private Action<T, int> _removeFeature;

        public PasteFeaturesOperation(IEnumerable<T> features,
            Func<T, int, int> addFeature,
            Action<T, int> removeFeature)
            : base(null)
        {
            // The sequence is copied once, so the same features are added on every Apply even if
            // the source changes.
            _features = features.ToArray();
            _addedIndices = new int[_features.Length];
            _addFeature = addFeature;
            _removeFeature = removeFeature;
        }

        protected override bool ApplyInternal()
        {
            for (int i = 0; i < _features.Length; i++)
            {
                var fid = _addFeature(_features[i], i);
                _addedIndices[i] = fid;
            }

            return true;
        }

        protected override bool UndoInternal()
        {
            // Removal runs from last to first, the reverse of the order Apply added them in.
            for (int i = _features.Length - 1; i >= 0; i--)
            {
                _removeFeature(_features[i], _addedIndices[i]);
            }

            return true;
        }
    }
}
