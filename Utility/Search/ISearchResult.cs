/*
 * Pairs a search item with a settable float Score.
 */
namespace Utility.Search;
public interface ISearchResult
{
	public ISearchItem Item { get; }
	public float Score { get; set; }
}
