namespace Utility.VisualElements;

/// <summary>
/// An interface that allows handler classes to create their own transform system for manipulating visual elements
/// </summary>
public interface ITransformSystemProvider
{
	public ITransformSystem Create();
}
