/*
 * Checks that AdvancedCollection.SetRange replaces the items at the given indices and raises one
 * Replace event per item.
 */
using System.Collections.Specialized;
using Utility.DataStructures;

namespace CSharpTests.Utility;

public class AdvancedCollectionTests
{
	[Fact]
	public void SetRangeTellsListenersOfEachReplacedItem()
	{
		var list = new AdvancedCollection<string>(["a", "b", "c"]);
		var seen = new List<(NotifyCollectionChangedAction, int, object, object)>();
		list.CollectionChanged += (s, e) => seen.Add((e.Action, e.NewStartingIndex, e.NewItems[0], e.OldItems[0]));

		// Indices and values pair up: index 0 takes x in place of a, index 2 takes z in place of
		// c, and b at index 1 is left alone.
		list.SetRange([0, 2], ["x", "z"]);

		Assert.Equal(["x", "b", "z"], list);
		Assert.Equal([(NotifyCollectionChangedAction.Replace, 0, "x", "a"), (NotifyCollectionChangedAction.Replace, 2, "z", "c")], seen);
	}
}
