namespace Utility.VisualElements;

/// <summary>
/// Manages creation of <see cref="ILabel"/>s in a way that enables some common behavior.
/// </summary>
public interface ILabelProvider
{
	/// <summary>
	/// Each acquired label should go back through Return.
	/// </summary>
	public ILabel Acquire();
	public void Return(ILabel label);

}
