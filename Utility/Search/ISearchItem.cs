namespace Utility.Search;

/// <summary>
/// The nearly bare bones search item to show in a search box
/// </summary>
public interface ISearchItem
{
	public string Title { get; set; }
	public string? Subheading { get; set; }
	/// <summary>
	/// Payload holds whatever object the search item stands for, and callers cast it back.
	/// </summary>
	public object Payload { get; }
}
