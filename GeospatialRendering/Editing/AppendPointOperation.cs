/*
 * Adds one point to the end of a point collection as an undoable edit. The constructor takes the
 * query point from the hit-test args, and the base class copies the current selection at the same
 * time. Apply appends the point. Undo restores that selection, then drops the last element.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class AppendPointOperation : PointOperationBase
    {
        public override string Description => $"Add Point ({_pt.X},{_pt.Y})";
        private readonly Point _pt;
        
        /// <summary>
        /// Get the point that was inserted by this operation.
        /// </summary>
        public Point Point
        {
            get { return _pt; }
        }

        public AppendPointOperation(
            Func<IPointCollection> getPc,
            HitTestArgs args,
            SelectedSet selectedPoints) : base(selectedPoints, getPc, args)
        {
            _pt = args.QueryPoint;
        }

        protected override bool ApplyInternal()
        {
            if (!base.ApplyInternal())
            {
                return false;
            }

            var pc = _getPointCollection();
            pc.Add(_pt);
            return true;
        }

        protected override bool UndoInternal()
        {
            if (!base.UndoInternal())
            {
                return false;
            }
            
            var pc = _getPointCollection();
            // This removes the last element instead of searching for _pt, so it relies on nothing
            // else having been appended after this operation's point.
            pc.RemoveAt(pc.Count - 1);
                
            return true;
        }
    }
}
