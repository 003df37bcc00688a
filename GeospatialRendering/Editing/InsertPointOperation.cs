/*
 * Inserts the query point at a fixed index in a point collection as an undoable edit. Apply
 * inserts it at _insertIdx. Undo restores the selection cached by the base class and removes
 * whatever sits at that same index.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class InsertPointOperation : PointOperationBase
    {
        private readonly Point _pt;
        private readonly int _insertIdx;
        public override string Description => $"Insert Point ({_pt.X},{_pt.Y})";

        public InsertPointOperation(Func<IPointCollection> getPc,
            int insertIdx,
            HitTestArgs args,
            SelectedSet selectedPoints) : base(selectedPoints, getPc, args)
        {
            _pt = _location.QueryPoint;
            _insertIdx = insertIdx;
        }

        protected override bool ApplyInternal()
        {
            if (!base.ApplyInternal())
            {
                return false;
            }

            var pc = _getPointCollection();
            pc.Insert(_insertIdx, _pt);

            return true;
        }

        protected override bool UndoInternal()
        {
            if (!base.UndoInternal())
            {
                return false;
            }

            var pc = _getPointCollection();
            // This removes by index, not by value. It assumes the points up to _insertIdx are
            // unchanged since Apply, as they are when undos run in reverse order.
            pc.RemoveAt(_insertIdx);

            return true;
        }
    }
}
