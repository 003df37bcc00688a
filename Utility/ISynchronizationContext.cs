namespace Utility;

/// <summary>
/// Runs actions on the thread or context that owns some state, e.g. a UI thread.
/// </summary>
public interface ISynchronizationContext
{
	void Sync(Action action);
}
