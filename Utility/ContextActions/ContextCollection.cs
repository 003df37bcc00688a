namespace Utility.ContextActions;

/// <summary>
/// A context menu entry that holds other entries. An inline collection shows its entries in the
/// menu it stands in; otherwise they open under its name.
/// </summary>
public class ContextCollection(string name, bool enabled, bool inline) : ContextBase(name, enabled)
{
	public bool Inline { get; } = inline;
	public List<IContextBase> ContextElements { get; } = new List<IContextBase>();
}
