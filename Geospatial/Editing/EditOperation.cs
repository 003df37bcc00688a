/*
 * Defines reversible edits, where each operation can apply its change and undo it;
 * TranslateFeatureOperation shifts a point collection by a vector.
 */
using Geospatial.Vectors;

namespace Geospatial.Editing
{
    public abstract class EditOperation
    {
        public abstract string Description { get; }
        public abstract void Apply();
        public abstract void Undo();
    }

    public class TranslateFeatureOperation : EditOperation
    {
        private readonly PointCollection _pc;
        private readonly Vector _vec;

        public TranslateFeatureOperation(PointCollection pc, Vector vec) {
            _pc = pc;
            _vec = vec;
        }

        public override string Description => $"Translate Points ({_vec.X},{_vec.Y})";
        public override void Apply() {
            _pc.Translate(_vec);
        }

        /// <summary>
        /// Undo translates by the negated vector so it cancels Apply, e.g. a shift of (3,-2) is
        /// reversed by a shift of (-3,2).
        /// </summary>
        public override void Undo() {
            _pc.Translate(_vec.Negate());
        }
    }

    public class EditSequence
    {
    }
}
