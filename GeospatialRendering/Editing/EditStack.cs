/*
 * Keeps the undo and redo history of EditOperation objects. Execute pushes an operation and
 * applies it. TryUndo and TryRedo move operations between the two stacks and run them, optionally
 * through a wrapper, and then call the invalidate callback. Silent operations are chained to their
 * neighbours, so one undo or redo covers them. Each attempt that passes the empty check is logged
 * to EditStackRecord, and that record is removed when the step reports failure.
 */
using System.Diagnostics;
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Geospatial.Rendering.Editing;

public class EditStack
{
	private static readonly ILogger _logger = LogHelper.GetLogger("EditStack");
	
	/// <summary>
	/// Used to 'poke' the layer saying that there's been a meaningful change,
	/// which will forward the request to invalidate rasters.
	///
	/// Think of it like: "File was saved, line was deleted, etc..."
	/// </summary>
	private Action? _invalidateLayer;
	/// <summary>
	/// Receives each Apply, Undo or Redo call to run; its return value decides whether the step
	/// succeeded.
	/// </summary>
	private Func<Func<bool>, bool>? _executionWrapper;
	/// <summary>
	/// Bumped on every Execute, TryUndo and TryRedo call, even one that finds an empty stack.
	/// </summary>
	private int _version;
	/// <summary>
	/// Set during TryUndo, so Execute throws if a new edit starts mid-undo, such as from within an
	/// undo callback.
	/// </summary>
	private bool _isUndoing;

	private List<EditStackRecordedOperation> _editStackRecord = [];

	public IReadOnlyList<EditStackRecordedOperation> EditStackRecord => _editStackRecord;

	private Stack<EditStackOperation> _undoStack = new();
	private Stack<EditStackOperation> _redoStack = new();

	public int UndoStackCount => _undoStack.Count;
	public int RedoStackCount => _redoStack.Count;
	public int Version => _version;

	public EditStack(Func<Func<bool>, bool>? executionWrapper = null, Action? invalidateLayer = null)
	{
		_invalidateLayer = invalidateLayer;
		_executionWrapper = executionWrapper;
	}

	/// <summary>
	/// Clears both stacks only; Version and EditStackRecord are kept.
	/// </summary>
	public void Reset()
	{
		_undoStack.Clear();
		_redoStack.Clear();
	}

	private bool ExecuteWithExecutionWrapper(Func<bool> action)
	{
		if (_executionWrapper == null)
			return action();

		return _executionWrapper(action);
	}

	public bool Execute(EditOperation editOperation, bool isSilent = false)
	{
		if (_isUndoing)
			throw new InvalidOperationException("Cannot execute a new edit operation while mid-undo.");

		_version++;

		var op = new EditStackOperation(editOperation, isSilent);
		LogEditStackEvent(EditExecutionMode.Execute, op);
		// The operation is pushed before it is applied, so on failure it is popped and its log
		// record removed, leaving history unchanged.
		_undoStack.Push(op);

		var success = ExecuteWithExecutionWrapper(op.Operation.Apply);

		if (!success)
		{
			_undoStack.Pop();
			_editStackRecord.RemoveAt(_editStackRecord.Count - 1);
			return false;
		}

		_invalidateLayer?.Invoke();
		// A successful new edit discards redo history.
		_redoStack.Clear();
		return true;
	}

	public bool TryUndo()
	{
		_version++;

		if (_undoStack.Count == 0)
			return false;

		// Example: Execute(X), then Execute(S, isSilent: true). One TryUndo undoes S, sees that it
		// is silent and recurses to undo X, so the pair acts as one step.
		_isUndoing = true;

		var op = _undoStack.Pop();
		LogEditStackEvent(EditExecutionMode.Undo, op);
		_redoStack.Push(op);

		var success = ExecuteWithExecutionWrapper(op.Operation.Undo);

		//If things didn't fully just return undo stack
		if (!success)
		{
			_isUndoing = false;
			_redoStack.Pop();
			_undoStack.Push(op);
			_editStackRecord.RemoveAt(_editStackRecord.Count - 1);
			return false;
		}

		_invalidateLayer?.Invoke();

		//If it's silent, keep popping the undo stack.
		if (op.IsSilent)
			//Recursive make sure we're returning the right value -- so if it fails, mark is undoing etc.
			if (!TryUndo())
			{
				_isUndoing = false;
				return false;
			}

		_isUndoing = false;
		return true;
	}

	public bool TryRedo()
	{
		_version++;

		if (_redoStack.Count == 0)
			return false;

		var op = _redoStack.Pop();
		LogEditStackEvent(EditExecutionMode.Redo, op);

		_undoStack.Push(op);

		var success = ExecuteWithExecutionWrapper(op.Operation.Redo);

		//If things didn't fully just return undo stack
		if (!success)
		{
			_undoStack.Pop();
			_redoStack.Push(op);
			_editStackRecord.RemoveAt(_editStackRecord.Count - 1);
			return false;
		}

		_invalidateLayer?.Invoke();

		// Mirrors the undo chain: after X is redone, a silent S next on the redo stack is redone
		// too.
		if (_redoStack.TryPeek(out var nextOp) && nextOp.IsSilent)
			if (!TryRedo()) //Recursive make sure we're returning the right value -- so if it fails.
				return false;

		return true;
	}

	private void LogEditStackEvent(EditExecutionMode mode, EditStackOperation op)
	{
		var logRecord = new EditStackRecordedOperation(op, mode);
		_editStackRecord.Add(logRecord);

		_logger.LogInformation(logRecord.DebugString());
	}

	/// <summary>
	/// Skips silent operations, unless they are allowed, and any operation whose type name starts
	/// with Assert. It pops each one, recurses and then pushes it back, so the stack is left as it
	/// was found.
	/// </summary>
	public bool TryPeekUndoStack(out EditOperation? op, bool allowSilentOperations = false)
	{
		if (!_undoStack.TryPeek(out var nextOp))
		{
			op = null;
			return false;
		}

		if ((nextOp.IsSilent && !allowSilentOperations)
			|| nextOp.Operation.GetType().Name.StartsWith("Assert"))
		{
			var removed = _undoStack.Pop();

			var ret = TryPeekUndoStack(out var innerOp, allowSilentOperations);

			_undoStack.Push(removed);

			op = innerOp;
			return ret;
		}

		op = nextOp.Operation;
		return true;
	}
}

/// <summary>
/// Pairs an operation with the flag that chains it to its neighbour during undo and redo.
/// </summary>
[DebuggerDisplay("{DebugString(),nq}")]
public struct EditStackOperation
{
	public EditOperation Operation;
	public bool IsSilent;

	internal EditStackOperation(EditOperation operation, bool isSilent)
	{
		Operation = operation;
		IsSilent = isSilent;
	}

	public string DebugString()
	{
		return Operation + " " + (IsSilent ? "(Silent)" : string.Empty);
	}
}

[DebuggerDisplay("{DebugString(),nq}")]
public struct EditStackRecordedOperation
{
	public EditStackOperation Operation { get; init; }
	public EditExecutionMode Mode { get; init; }

	public EditStackRecordedOperation(EditStackOperation operation, EditExecutionMode mode)
	{
		Operation = operation;
		Mode = mode;
	}

	public string DebugString()
	{
		if(Operation.IsSilent)
			return $"[{Mode}] {Operation.Operation} (Silent)";

		return $"[{Mode}] {Operation.Operation}";
	}
}
