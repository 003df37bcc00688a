/*
 * Named, described image whose bytes load asynchronously and may be null.
 */
namespace Utility.Systems;

public interface IImageProvider
{
	public string Name { get; }
	public string Description { get; }
	public Task<byte[]?> TryLoadImageAsync();
}
