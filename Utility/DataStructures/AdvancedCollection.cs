/*
 * Extends ObservableCollection with batch operations that change many items but report them to
 * CollectionChanged listeners as one summarizing event or a Reset. AddAll, RemoveAll, RemoveAllAt
 * and SetAll raise the flag _suppressCollectionChangedNotifications, so the per-item events from
 * the base methods are dropped, then clear it and raise their own event. SetRange and Set avoid
 * per-item events another way, by writing to Items directly, which raises nothing. Sort is the
 * exception: it moves items one at a time through Move, so each move is reported.
 */
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using Utility.Extensions;
using Utility.Interfaces;
using Utility.Interfaces.Misc;

namespace Utility.DataStructures;

/// <summary>
/// An ObservableCollection that has AddAll and RemoveAll methods to avoid unnecessary CollectionChanged events.
/// The CollectionChanged events will be deferred until all items have been added or removed, at which point a single CollectionChanged event (or a Reset event on a full refresh) is fired instead.
/// This can be useful for suppressing events that may cause excessive overhead to handle individually, e.g. if the list of changed items is too long to display in the UI or hits performance bottlenecks.
/// </summary>
public class AdvancedCollection<T> : ObservableCollection<T>, IAdvancedCollection<T>
{
	/// <summary>
	/// While true, OnCollectionChanged drops every event; the batch methods set it before their
	/// loops and clear it before raising their own event.
	/// </summary>
	private bool _suppressCollectionChangedNotifications;

	public AdvancedCollection()
		: base()
	{

	}

	public AdvancedCollection(IEnumerable<T> enumerable)
		: base(enumerable)
	{

	}

	/// <summary>
	/// A null list yields an empty collection instead of failing in the base constructor.
	/// </summary>
	public AdvancedCollection(List<T> list)
		: base (list ?? [])
	{
	
	}

	/// <summary>
	/// Only CollectionChanged is held back; the PropertyChanged notifications the base raises for
	/// Count and the indexer are not routed through here.
	/// </summary>
	protected override void OnCollectionChanged(NotifyCollectionChangedEventArgs e)
	{
		if (_suppressCollectionChangedNotifications)
		{
			return;
		}

		base.OnCollectionChanged(e);
	}

	/// <summary>
	/// Appends only items not already present and returns false when nothing was added. With
	/// fullRefresh, every item is appended without a duplicate check and listeners get a Reset.
	/// </summary>
	public bool AddAll(IEnumerable<T> data, bool fullRefresh = false)
	{
		if (!data.Any())
		{
			return false;
		}

		HashSet<T>? items = null;
        if (!fullRefresh)
        {
            // Above ten items on either side, membership is checked against a set built from the
            // current contents; smaller cases use a linear Contains scan.
            if (data.Count() > 10 || Count > 10)
            {
                items = new HashSet<T>(Count);
                items.AddRange(this);
            }
        }

		this._suppressCollectionChangedNotifications = true;
		List <T>? added = null;
		foreach (T datum in data)
		{
			if (fullRefresh)
			{
				Add(datum);
			}
			else
			{
				if(items != null)
				{
					if (items.Contains(datum))
					{
						continue;
					}
				}
				else
				{
                    if (Contains(datum))
                    {
                        continue;
                    }
                }

				added ??= [];
				added.Add(datum);

                // The set also gets the new item, so a duplicate later in the same input is
                // skipped.
                items?.Add(datum);
                base.Add(datum);

            }
		}
		this._suppressCollectionChangedNotifications = false;

		if(added == null && !fullRefresh)
		{
			return false;
		}

        if(fullRefresh)
		{
            Refresh();
        }
		else
		{
            // The start index is where the first new item landed: 5 existing items plus 3 added
            // gives Count 8 and index 8 - 3 = 5.
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, added, Count - added!.Count));
        }

        return true;
    }

    /// <summary>
    /// Removes the given items that are present and returns false if none were. One Remove event is
    /// raised only when the removals formed one contiguous run; otherwise listeners get a Reset.
    /// </summary>
    public bool RemoveAll(IEnumerable<T> data, bool fullRefresh = false)
    {
		if (!data.Any())
		{
			return false;
		}

		HashSet<T>? items = null;
        if (!fullRefresh)
        {
            if (data.Count() > 10 || Count > 10)
            {
                items = new HashSet<T>(Count);
                items.AddRange(this);
            }
        }

        this._suppressCollectionChangedNotifications = true;
		List<T>? removed = null;
		int firstIndex = -1;
		bool contiguous = true;
		foreach (T datum in data)
		{
			if(items != null)
			{
				if (!items.Contains(datum))
				{
					continue;
				}
			}
			else
			{
				if (!Contains(datum))
				{
					continue;
				}
			}

            if (removed == null)
            {
                removed ??= [];
                firstIndex = IndexOf(datum);
            }

            // After each removal the following items shift down, so a contiguous run always shows
            // its next item at firstIndex. For [a,b,c,d] with input b,c, both are found at 1. This
            // only holds when the input lists the run in collection order.
            contiguous &= IndexOf(datum) == firstIndex;
            removed.Add(datum);

			items?.Remove(datum);
            Remove(datum);

        }
        this._suppressCollectionChangedNotifications = false;

        if (removed == null || removed.Count == 0)
        {
            return false;
        }

        if (fullRefresh)
        {
            Refresh();
        }
        else
        {
            if (contiguous)
            {
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, removed, firstIndex));
            }
            else
            {
                Refresh();
            }
        }

        return true;
    }

    /// <summary>
    /// Removes items by position and reports them like RemoveAll: one Remove event for a contiguous
    /// run, otherwise a Reset.
    /// </summary>
    public bool RemoveAllAt(IEnumerable<int> data, bool fullRefresh = false)
    {
        if (!data.Any())
        {
            return false;
        }

        this._suppressCollectionChangedNotifications = true;
        List<T>? removed = [];
        int lastIndex = -1;
        bool contiguous = true;
        // Removing the highest index first keeps the lower indices pointing at their original
        // items.
        foreach(int index in data.OrderDescending())
        {
            // Indices 3,1,2 are visited as 3,2,1; each is one below the last, so the run is
            // contiguous and lastIndex ends at 1. A repeated index breaks the run.
            contiguous &= lastIndex < 0 || index == lastIndex - 1;
            lastIndex = index;
            T item = this[index];
            removed.Add(item);
            this.RemoveAt(index);

        }
        this._suppressCollectionChangedNotifications = false;

        if(removed == null)
        {
            return false;
        }

        if (fullRefresh)
        {
            Refresh();
        }
        else
        {
            if (contiguous)
            {
                // Items were collected highest index first; reversing puts them in collection
                // order starting at lastIndex.
                removed.Reverse();
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, removed, lastIndex));
            }
            else
            {
                Refresh();
            }
        }

        return true;
    }

    /// <summary>
    /// Replaces the whole contents with data, in data's order.
    /// </summary>
    public void SetAll(IEnumerable<T> data, bool fullRefresh = false)
    {
        this._suppressCollectionChangedNotifications = true;

		HashSet<T> previous = this.ToHashSet();
		List<T> dataList = data.ToList();

		this.Clear();
		for(int i = 0; i < dataList.Count; i++)
		{
			T datum = dataList[i];
            // A match is dropped from previous, and i-- makes the loop handle the same datum
            // again. On that second pass it is no longer in previous, so it is added. previous
            // ends up holding only the old items that were absent from data.
            if (previous.Contains(datum))
            {
                previous.Remove(datum);
				datum.Equals(datum);
				i--;
				continue;
            }

            base.Add(datum);
		}

		this._suppressCollectionChangedNotifications = false;

		if(fullRefresh)
		{
			Refresh();
        }
		else
		{
            // Reports data as the new items and the dropped old items as the replaced ones, at
            // index 0.
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, data.ToList(), previous.ToList(), 0));
        }
    }

    public void SetRange(IList<int> indices, IEnumerable<T> dataList, bool fullRefresh = false)
    {
        if (indices.Count == 0)
        {
            return;
        }

        // Checks, before any write, that both sequences have the same count and every index is
        // within the collection.
        ValidateIndices(indices, dataList);

        List<T> dataListList = dataList.ToList();
        List<T> replacedItems = new List<T>();

        for (int i = 0; i < dataListList.Count; i++)
        {
            T newValue = dataListList[i];
            int   itemIndex = indices[i];

            // These writes go straight to Items, which raises no events. Listeners are told after
            // the loop: one Replace per item, or a single Reset on a full refresh.
            replacedItems.Add(this.Items[indices[i]]);

            // Replace the item in the list
            this.Items[indices[i]] = newValue;
        }

        if(fullRefresh)
        {
            this.Refresh();
        }
        else
        {
            for (int i = 0; i < replacedItems.Count; i++)
            {
                OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, dataListList[i], replacedItems[i], indices[i]));
            }
        }
    }

    private void ValidateIndices(IList<int> indices, IEnumerable<T> dataList)
    {
        if (indices.Count != dataList.Count())
        {
            throw new ArgumentException("Count of indices must match count of data.");
        }

        int smallestIndex = int.MaxValue;
        int largestIndex = int.MinValue;
        foreach (int i in indices)
        {
            smallestIndex = Math.Min(i, smallestIndex);
            largestIndex = Math.Max(i, largestIndex);
        }

        if (smallestIndex < 0)
        {
            throw new IndexOutOfRangeException($"SetRange called with negative index: {smallestIndex}");
        }
        if (largestIndex >= Count)
        {
            throw new IndexOutOfRangeException($"SetRange called with index out of range: {largestIndex}{Environment.NewLine}Collection count: {Count}");

        }
    }

    /// <summary>
    /// Tells listeners to reread the whole collection.
    /// </summary>
    public void Refresh()
    {
        this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
    }

    /// <summary>
    /// Writes go to Items, which raises no events. Afterwards listeners get either a Reset or one
    /// Replace with all new and all old items and no index.
    /// </summary>
    public void Set(IEnumerable<T> data, bool refresh = false)
    {
        var previousData = new List<T>(this.Items);
        
        this.Items.Clear();
        foreach (var datum in data)
        {
            this.Items.Add(datum);
        }

        if(refresh)
        {
            this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }
        else
        {
            this.OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Replace, data.ToList(), previousData));
        }
    }

    /// <summary>
    /// Sorts a copy, then for each position i moves the item that belongs there from its current
    /// index. For [c,a,b] the steps are 1→0 then 2→1, giving [a,b,c].
    /// </summary>
    public void Sort(Comparison<T> sortFunc)
	{
		if (this.Items.Count < 2)
		{
			return;
		}

		List<T> list = new List<T>(this);
		list.Sort(sortFunc);

		for (int i = 0; i < list.Count; i++)
			Move(IndexOf(list[i]), i);
	}
}
