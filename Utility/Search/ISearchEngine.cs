namespace Utility.Search;

/// <summary>
/// A search over a set of items, made ready by <see cref="Initialize"/>.
/// </summary>
public interface ISearchEngine
{
	void Initialize();

	ValueTask<IEnumerable<ISearchResult>> Search(string searchTerm);
}
