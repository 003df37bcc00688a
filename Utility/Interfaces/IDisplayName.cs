namespace Utility.Interfaces;

/// <summary>
/// Implemented by objects that have a name to show to the user.
/// </summary>
public interface IDisplayName
{
	string DisplayName { get; }
}
