using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Moves the selected vertices by a vector and merges a moved vertex with an unselected
    /// neighbour it lands on.
    /// </summary>
    public class TranslatePointOperation : PointOperationBase
    {
        private readonly Vectors.Vector _vec;
        public override string Description => $"Translate Points ({_vec.X},{_vec.Y})";

        /// <summary>
        /// Maps a moved vertex index to the side merged: true for the right neighbour, false for
        /// the left.
        /// </summary>
        private Dictionary<int, bool> _combinedPtIndices;

        /// <summary>
        /// Get the delta vector
        /// </summary>
        public Vectors.Vector Delta
        {
            get { return _vec; }
        }

        public TranslatePointOperation(
            Func<IPointCollection> getPc,
            SelectedSet set,
            HitTestArgs location,
            Vectors.Vector vec) : base(set, getPc, location)
        {
            _vec = vec;
        }

        /// <summary>
        /// Once this has had operate called, this function can return all the indices that were combined into the feature
        /// </summary>
        private Dictionary<int, bool> GetCombinedPtIndices()
        {
            if (_combinedPtIndices == null)
            {
                _combinedPtIndices = new Dictionary<int, bool>();
            }

            return _combinedPtIndices;
        }

        protected override bool ApplyInternal()
        {
            if (!base.ApplyInternal())
            {
                return false;
            }

            var pc = _getPointCollection();

            if (_combinedPtIndices != null)
            {
                _combinedPtIndices.Clear();
            }
     
            // Highest index first, so removing a neighbour during the loop does not shift vertices
            // still to be processed at lower indices.
            foreach (var ptIdx in _cachedSelection.Elements.OrderDescending())
            {
                var pt = pc[ptIdx];
                var newPoint = pt.Translate(_vec);
                pc[ptIdx] = newPoint;

                var leftPtIdx = ptIdx - 1;
                var rightPtIdx = ptIdx + 1;

                // Only unselected neighbours are merged; selected ones move too and are handled on
                // their own pass.
                if (ptIdx != 0 && !_cachedSelection.Contains(leftPtIdx))
                {
                    // Tolerance scales with the window cell size, so merging depends on the zoom
                    // when the edit was made.
                    if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(newPoint, pc[leftPtIdx], _location.Window.CellSize))
                    {
                        //the new point is too close to the point to its left
                        GetCombinedPtIndices().Add(ptIdx, false);
                        // The moved vertex now sits at index ptIdx minus one; the left merge skips
                        // the right check for this vertex.
                        pc.RemoveAt(leftPtIdx);
                        continue;
                    }
                }

                // pc.Count is read after earlier removals, so the last-index check uses the
                // current length.
                if (ptIdx != pc.Count - 1 && !_cachedSelection.Contains(rightPtIdx))
                {
                    if (EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(newPoint, pc[rightPtIdx], _location.Window.CellSize))
                    {
                        //the new point is too close to the point to its right
                        GetCombinedPtIndices().Add(ptIdx, true);
                        pc.RemoveAt(rightPtIdx);
                    }
                }
            }

            // Any merge changes indices, so the selection is cleared rather than left pointing at
            // shifted vertices.
            if (GetCombinedPtIndices().Count > 0)
            {
                //if the cached selection is going to remove a point due to the duplicate points, then we need to clear the selection.
                //as the simplest way to undo the selection after the points have been re-added
                _selectedSet.Clear();
            }

            return true;
        }

        protected override bool UndoInternal()
        {
            if (!base.UndoInternal())
            {
                return false;
            }

            var pc = _getPointCollection();
            // Merged neighbours are reinserted before the reverse move so cached selection indices
            // line up again.
            RebuildCombinedInternalPoints();

            foreach (var ptIdx in _cachedSelection.Elements)
            {
                var pt = pc[ptIdx];
                pc[ptIdx] = pt.Translate(_vec.Negate());
            }

            return true;
        }

        private void RebuildCombinedInternalPoints()
        {
            var pc = _getPointCollection();

            // Ascending order restores lower indices first, so higher entries find their vertices
            // at the recorded positions.
            foreach (var ptIdx in GetCombinedPtIndices().Keys.Order())
            {
                var combinedRight = GetCombinedPtIndices()[ptIdx];

                if (combinedRight)
                {
                    // Reinserts a copy of the merged vertex, which the reverse move below then
                    // shifts back, not the removed neighbour itself.
                    pc.Insert(ptIdx + 1, pc[ptIdx]);
                }
                else
                {
                    pc.Insert(ptIdx - 1, pc[ptIdx - 1]);
                }
            }
        }
    }
}
