/*
 * Base class for point edits that snapshot the selection when the operation is created. The
 * constructor copies the selected set and its VersionXY. ApplyInternal only returns true.
 * UndoInternal replaces the live selection with the snapshot and forces the saved version back, so
 * subclasses call it before undoing their own change.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public abstract class PointOperationBase : EditOperation
    {
        protected readonly SelectedSet _selectedSet;

        protected SelectedSet _cachedSelection;
        private long _cachedSelectionVersion;
        /// <summary>
        /// This is a delegate, so each Apply and Undo fetches whichever collection it returns at
        /// that moment.
        /// </summary>
        protected Func<IPointCollection> _getPointCollection;

        public PointOperationBase(SelectedSet selectedPoints,
            Func<IPointCollection> getPointCollection,
            HitTestArgs args)
            : base(args)
        {
            _selectedSet = selectedPoints;
            _cachedSelection = new SelectedSet(_selectedSet);
            _cachedSelectionVersion = _selectedSet.VersionXY;
            _getPointCollection = getPointCollection;
        }

        protected override bool ApplyInternal()
        {
            return true;
        }

        protected override bool UndoInternal()
        {
            _selectedSet.Clear();

            foreach (var element in _cachedSelection.Elements)
            {
                _selectedSet.Add(element);
            }

            // This puts back the version recorded at construction after the Clear and Add calls
            // above.
            _selectedSet.ForceSetVersion(_cachedSelectionVersion);
            return true;
        }
    }
}
