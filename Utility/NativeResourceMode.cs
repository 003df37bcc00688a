namespace Utility;

/// <summary>
/// Who owns a native resource, and so who opens and disposes it.
/// </summary>
public enum NativeResourceMode
{
	/// <summary>Held open and owned: disposed with its holder.</summary>
	KeepOpen,
	/// <summary>Opened from a factory for each use and disposed after it.</summary>
	OpenOnDemand,
	/// <summary>Lent by another owner: never disposed by its holder.</summary>
	OnLoan,
	/// <summary>Made by its holder, which disposes it.</summary>
	Owned,
	/// <summary>Given to its holder, which does not dispose it.</summary>
	Supplied,
	DisposeObject,
	DoNotDispose,
	/// <summary>No resource is available.</summary>
	Disabled,
}
