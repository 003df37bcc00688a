/*
 * Deletes each point in the selection captured at construction and makes the deletion undoable.
 * Apply removes points from the highest index down and saves each one under its original index. It
 * then selects one surviving neighbour when more than two points remain. Undo reinserts the saved
 * points in ascending index order and selects exactly those points.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class DeletePointOperation : PointOperationBase
    {
        public override string Description => "Delete point";

        private Dictionary<int, Point> _deletedPoints;

        public DeletePointOperation(Func<IPointCollection> getPc,
            SelectedSet selectedPoints) : base(selectedPoints, getPc, null)
        {

            _deletedPoints = new Dictionary<int, Point>();
        }

        protected override bool ApplyInternal()
        {
            if (!base.ApplyInternal())
            {
                return false;
            }

            var pc = _getPointCollection();
            // Removing in descending order keeps lower indices valid. For example, deleting {2,5}
            // removes 5 first, so index 2 still names the same point.
            var sortedIndices = new List<int>(_cachedSelection.Elements.OrderByDescending(idx => idx));

            foreach (var selPtIndex in sortedIndices)
            {
                var pt = pc[selPtIndex];
                _deletedPoints[selPtIndex] = pt;
                pc.RemoveAt(selPtIndex);
            }

            _selectedSet.Clear();

            if (pc.Count > 2 && sortedIndices.Count > 0)
            {
                //the indices are sorted descending, so the last one is the lowest index that was deleted
                //select the point that now sits at that index
                var deletedIdx = sortedIndices[sortedIndices.Count - 1];
                var pointIndexToSelect = deletedIdx;

                if (deletedIdx == 1)
                {
                    pointIndexToSelect = 1;
                }

                // The last point is never chosen. With 4 points left, a candidate index of 3 or
                // more becomes 2.
                if (pointIndexToSelect >= pc.Count - 1)
                {
                    //we are at the end of the line
                    pointIndexToSelect = pc.Count - 2;
                }

                _selectedSet.Add(pointIndexToSelect);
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

            // This discards the selection the base class just restored, so after undo only the
            // reinserted points are selected.
            _selectedSet.Clear();

            // Ascending order refills each gap before higher indices are used. With {2,5} deleted
            // from 7 points, point 2 goes back first, so point 5 lands at its original position.
            foreach (var deletedPt in _deletedPoints.Keys.OrderBy(a => a))
            {
                var pt = _deletedPoints[deletedPt];

                if (deletedPt >= pc.Count)
                {
                    pc.Add(pt);
                }
                else
                {
                    pc.Insert(deletedPt, pt);
                }

                _selectedSet.Add(deletedPt);
            }

            return true;
        }
    }
}
