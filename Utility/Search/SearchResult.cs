/*
 * Pairs a matched search item with the score used to rank it.
 */
namespace Utility.Search;

public class SearchResult<T> : ISearchResult
{
    public SearchItem<T> Item { get; set; }
    ISearchItem ISearchResult.Item => Item;

    public float Score { get; set; }

    public SearchResult() { }
}
