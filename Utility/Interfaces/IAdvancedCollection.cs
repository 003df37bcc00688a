/*
 * Declares an observable list contract over IList, IReadOnlyList and INotifyCollectionChanged,
 * adding batch add, remove, set and sort members whose refresh flag defaults to false.
 */
using System.Collections.Specialized;

namespace Utility.Interfaces.Misc;

/// <summary>
/// An observable list whose batch changes raise one collection-changed event.
/// </summary>
public interface IAdvancedCollection<T> : IList<T>, IReadOnlyList<T>, INotifyCollectionChanged
{
	bool AddAll(IEnumerable<T> data, bool fullRefresh = false);
	bool RemoveAll(IEnumerable<T> data, bool fullRefresh = false);
	/// <summary>
	/// Takes positions in the list rather than items, unlike RemoveAll.
	/// </summary>
	bool RemoveAllAt(IEnumerable<int> data, bool fullRefresh = false);
	void SetAll(IEnumerable<T> data, bool fullRefresh = false);
	void SetRange(IList<int> indices, IEnumerable<T> dataList, bool fullRefresh = false);
	void Set(IEnumerable<T> data, bool refresh = false);
	void Refresh();
	void Sort(Comparison<T> sortFunc);
}
