/*
 * Base for an undoable edit: subclasses supply ApplyInternal and UndoInternal, while Apply, Undo
 * and Redo wrap them with optional before and after callbacks. Apply may run only once. Undo and
 * Redo need a prior Apply, and Undo leaves the applied flag set, so Undo and Redo can alternate.
 * Any false result, from the internal step or from a callback, becomes an
 * InvalidOperationException, so these public methods return true whenever they return.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Editing;

public abstract class EditOperation
{
	protected HitTestArgs _location;
	private bool _isApplied;

	public abstract string Description { get; }

	public Func<bool>? OnApplyingCallback { get; set; }

	public Func<bool>? OnAppliedCallback { get; set; }

	public Func<bool>? OnUndoingCallback { get; set; }

	public Func<bool>? OnUndoneCallback { get; set; }

	public Func<bool>? OnRedoingCallback { get; set; }

	public Func<bool>? OnRedoneCallback { get; set; }

	public HitTestArgs Location => _location;

	public EditOperation(HitTestArgs args)
	{
		_location = args;
	}

	/// <summary>
	/// The flag is set before any work runs, so a second Apply throws even if this one failed
	/// partway.
	/// </summary>
	public bool Apply()
	{
		if (_isApplied)
			throw new InvalidOperationException("This action has already been applied. Please undo / redo.");

		_isApplied = true;

		TryExecuteApplyingCallback();
		var success = ApplyInternal();
		TryThrowEditStackFailure(success);
		TryExecuteAppliedCallback();

		return true;
	}

	protected abstract bool ApplyInternal();

	public bool Redo()
	{
		if (!_isApplied)
			throw new InvalidOperationException("This action has not been executed yet, please Apply first.");

		_isApplied = true;

		// Redo prefers the redo-specific callbacks. When one is not set, it falls back to the
		// matching apply callback, so subscribers that only hook applying still run on a redo.
		if (!TryExecuteRedoingCallback())
			TryExecuteApplyingCallback();

		var success = ApplyInternal();
		TryThrowEditStackFailure(success);

		if (!TryExecuteRedoneCallback())
			TryExecuteAppliedCallback();

		return true;
	}

	public bool Undo()
	{
		if (!_isApplied)
			throw new InvalidOperationException("This action has not been executed yet, please Apply first.");

		TryExecuteUndoingCallback();
		var success = UndoInternal();
		TryThrowEditStackFailure(success);
		TryExecuteUndoneCallback();

		return true;
	}

	protected abstract bool UndoInternal();

	/// <summary>
	/// Each TryExecute helper returns false only when no callback is set; a callback that is set
	/// and returns false throws instead.
	/// </summary>
	private bool TryExecuteRedoingCallback()
	{
		if (OnRedoingCallback == null)
			return false;

		var success = OnRedoingCallback();
		TryThrowEditStackFailure(success);
		return true;
	}

	private bool TryExecuteRedoneCallback()
	{
		if (OnRedoneCallback == null) 
			return false;

		var success = OnRedoneCallback?.Invoke() ?? true;
		TryThrowEditStackFailure(success);
		return true;
	}

	private bool TryExecuteUndoingCallback()
	{
		if (OnUndoingCallback == null)
			return false;

		var success = OnUndoingCallback();
		TryThrowEditStackFailure(success);
		return true;
	}

	private bool TryExecuteUndoneCallback()
	{
		if (OnUndoneCallback == null)
			return false;

		var success = OnUndoneCallback();
		TryThrowEditStackFailure(success);
		return true;
	}

	private bool TryExecuteApplyingCallback()
	{
		if (OnApplyingCallback == null)
			return false;

		var success = OnApplyingCallback();
		TryThrowEditStackFailure(success);
		return true;
	}

	private bool TryExecuteAppliedCallback()
	{
		if (OnAppliedCallback == null)
			return false;

		var success = OnAppliedCallback?.Invoke() ?? true;
		TryThrowEditStackFailure(success);
		return true;
	}

	private void TryThrowEditStackFailure(bool success)
	{
		if(success)
			return;

		throw new InvalidOperationException("Not sure what to do with a apply/undo failure...");
	}
}
