/*
 * Moves all points of a point collection by one fixed vector as an undoable edit. Undo moves them
 * back by the negated vector.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing
{
    public class TranslateFeatureOperation : EditOperation
    {
        private readonly PointCollection _pc;
        private readonly Vectors.Vector _vec;
        public override string Description => $"Translate Points ({_vec.X},{_vec.Y})";

        public TranslateFeatureOperation(PointCollection pc, Vectors.Vector vec) : base(null)
        {
            _pc = pc;
            _vec = vec;
        }

        protected override bool ApplyInternal()
        {
            _pc.Translate(_vec);
            return true;
        }

        protected override bool UndoInternal()
        {
            // No copy of the points is kept; Undo relies on applying the opposite vector.
            _pc.Translate(_vec.Negate());
            return true;
        }
    }
}
