/*
 * Groups several edit operations into one undoable step. The first successful Apply calls Apply on
 * each child in order; later Applies call Redo instead. Undo calls Undo on the children in reverse
 * order. A child returning false stops the loop and makes the group return false, leaving the
 * children already processed in their changed state. A null list makes both methods return false.
 */
namespace Geospatial.Rendering.Editing
{
    public class MultiOperationEditOperation: EditOperation
    {
        private IEnumerable<EditOperation> _operations;
        /// <summary>
        /// This is set only after a full successful pass, so a pass that fails part way will call
        /// Apply, not Redo, on the next attempt.
        /// </summary>
        private bool _hasApplied;

        public override string Description => "Multi-Operation";

        public MultiOperationEditOperation(params EditOperation[] operations) : base(null)
        {
            _operations = operations;
        }
        
        public MultiOperationEditOperation(IEnumerable<EditOperation> operations) : base(null)
        {
            _operations = operations;
        }

        protected override bool ApplyInternal()
        {
            if (_operations == null)
            {
                return false;
            }

            foreach (var op in _operations)
            {
                if (_hasApplied)
                {
                    if (!op.Redo())
                    {
                        return false;
                    }
                }
                else
                {
                    if (!op.Apply())
                    {
                        return false;
                    }   
                }
            }

            _hasApplied = true;
            return true;
        }

        protected override bool UndoInternal()
        {
            if (_operations == null)
            {
                return false;
            }
            
            // Reverse order lets each child undo against the state it left behind, after any later
            // children have undone theirs.
            foreach (var op in _operations.Reverse())
            {
                if (!op.Undo())
                {
                    return false;
                }
            }

            return true;
        }
    }
}
