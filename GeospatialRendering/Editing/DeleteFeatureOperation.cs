/*
 * Removes one feature by index from a vector collection as an undoable edit. Apply records whether
 * that index was selected, clears the whole selection, keeps the removed item and removes it. Undo
 * puts the item back at the same index, or appends it when that index is now past the end. It
 * reselects only that one index, and only if it was selected before.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class DeleteFeatureOperation<T> : EditOperation
    {
        public override string Description => "Delete feature";
        private readonly IVectorCollection<T> _pc;
        private  int _idx;
        
        
        private SelectedSet _set;
        private T _removed;
        private bool _wasSelected;
        

        public DeleteFeatureOperation(IVectorCollection<T> pc, SelectedSet set, int idx)
            : base(null)
        {
            _idx = idx;
            _pc = pc;
            _set = set;
        }

        protected override bool ApplyInternal()
        {
            _wasSelected = _set.Contains(_idx);

            _set.Clear();

            _removed = _pc[_idx];

            _pc.RemoveAt(_idx);

            return true;
        }

        protected override bool UndoInternal()
        {
            // With 3 items left and _idx 3, Insert would be out of range, so Add places the item
            // at index 3 instead.
            if (_idx >= _pc.Count)
            {
                _pc.Add(_removed);
            }
            else
            {
                _pc.Insert(_idx, _removed);
            }

            if (_wasSelected)
            {
                _set.Add(_idx);
            }
            
            return true;
        }
    }
}
