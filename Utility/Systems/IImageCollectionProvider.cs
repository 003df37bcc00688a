/*
 * Typed image collection that also raises collection-change notifications. Its explicit default
 * members forward the non-generic base calls to the typed Add, AddFromFile and AddFromFileAsync,
 * so implementers write only the T versions.
 */
using System.Collections.Specialized;

namespace Utility.Systems;

public interface IImageCollectionProvider<T> : IImageCollectionProviderBase, INotifyCollectionChanged where T : IImageProvider
{
	public Task<List<T>> LoadImageDataAsync();

	public T Add(string name, string desc, byte[] imgData);

	public T AddFromFile(string filename);

	public Task<T> AddFromFileAsync(string filename);

	IImageProvider IImageCollectionProviderBase.Add(string name, string desc, byte[] imgData)
	{
		return Add(name, desc, imgData);
	}

	IImageProvider IImageCollectionProviderBase.AddFromFile(string filename)
	{
		return AddFromFile(filename);
	}

	async Task<IImageProvider> IImageCollectionProviderBase.AddFromFileAsync(string filename)
	{
		return await AddFromFileAsync(filename);
	}
}
