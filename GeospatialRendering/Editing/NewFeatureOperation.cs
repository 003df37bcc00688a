/*
 * Adds a feature built from the query point to a vector collection as an undoable edit. The
 * constructor builds the feature once through the supplied delegate and copies the current
 * selection. Apply appends that same feature instance. Undo removes the last item and restores the
 * copied selection.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class NewFeatureOperation<T> : EditOperation
    {
        private readonly Point _pt;
        private readonly IVectorCollection<T> _vectorCollection;
        private T _pl;
        private Func<Point, T> _buildFeature;
        private SelectedSet _selectedSet;
        private SelectedSet _previousSelectedSet;

        public override string Description => "Add Feature";

        public NewFeatureOperation(IVectorCollection<T> vectorCollection,
            SelectedSet set,
            HitTestArgs args,
            Func<Point, T> buildFeature) : base(args)
        {
            _selectedSet = set;
            _buildFeature = buildFeature;
            _pt = args.QueryPoint;
            _vectorCollection = vectorCollection;
            _previousSelectedSet = new SelectedSet(_selectedSet);
            // The feature is built here rather than in Apply, so every Apply adds the same object
            // instead of a freshly built one.
            _pl = _buildFeature(_pt);
        }

        protected override bool ApplyInternal()
        {
            _vectorCollection.Add(_pl);

            return true;
        }

        protected override bool UndoInternal()
        {
            // This removes the last item, so it assumes the new feature is still at the end of the
            // collection.
            _vectorCollection.RemoveAt(_vectorCollection.Count - 1);
            _selectedSet.Clear();

            foreach (var element in _previousSelectedSet.Elements)
            {
                _selectedSet.Add(element);
            }

            return true;
        }
    }
}
