namespace Utility.ContextActions;

/// <summary>
/// An entry of a context menu.
/// </summary>
public interface IContextBase
{
	string Name { get; }
	bool Enabled { get; set; }
}

/// <summary>
/// A named context menu entry that can be turned off.
/// </summary>
public class ContextBase(string name, bool enabled) : IContextBase
{
	public string Name { get; } = name;
	public bool Enabled { get; set; } = enabled;
	public override string ToString() => Name;
}
