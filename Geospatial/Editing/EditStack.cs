/*
 * Keeps undo and redo history for edit operations: Execute applies an operation and records it for
 * undo, while TryUndo and TryRedo move the newest operation between the two stacks, reversing or
 * reapplying it.
 */
using System.Collections.Generic;

namespace Geospatial.Editing
{
    public class EditStack
    {
        public Stack<EditOperation> _undoStack = new Stack<EditOperation>();
        public Stack<EditOperation> _redoStack = new Stack<EditOperation>();

        public void Execute(EditOperation op) {
            op.Apply();

            _undoStack.Push(op);
            // A new edit clears the redo history, because redoing those operations would assume
            // the state from before this edit.
            _redoStack.Clear();
        }

        public void ClearStack() {
            _undoStack.Clear();
            _redoStack.Clear();
        }

        public bool TryUndo() {
            if (_undoStack.Count > 0) {
                var cmd = _undoStack.Pop();
                cmd.Undo();
                _redoStack.Push(cmd);
                return true;
            }

            return false;
        }

        public bool TryRedo() {
            if (_redoStack.Count > 0) {
                var cmd = _redoStack.Pop();
                cmd.Apply();
                _undoStack.Push(cmd);
                return true;
            }

            return false;
        }
    }
}
