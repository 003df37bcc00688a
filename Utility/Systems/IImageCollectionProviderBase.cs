/*
 * Image collection contract: loads image providers asynchronously, adds images from raw bytes or
 * files, and exposes collection change events.
 */
using System.Collections.Specialized;

namespace Utility.Systems;

public interface IImageCollectionProviderBase: INotifyCollectionChanged
{
	Task<IReadOnlyList<IImageProvider>> LoadGenericImageDataAsync();
	IImageProvider Add(string name, string desc, byte[] imgData);
	IImageProvider AddFromFile(string filename);
	Task<IImageProvider> AddFromFileAsync(string filename);
}
