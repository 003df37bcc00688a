// Stand-in for GARNEMEX.CS (not in the tree): an ObservableCollection with range edits. Each range edit raises
// the usual per-item events, or, when suppressCollectionChanged is set, makes its changes quietly and raises one Reset.
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;

namespace GARNEMEX.CS.Collections
{
    public class CustomObservableCollection<T> : ObservableCollection<T>
    {
        public CustomObservableCollection() { }

        public CustomObservableCollection(IEnumerable<T> items) : base(items) { }

        /// <summary>Tells the listeners to read the whole collection again.</summary>
        public void Refresh() => Edit(true, null, () => { });

        public void AddRange(IEnumerable<T> items, bool suppressCollectionChanged = false)
        {
            Edit(suppressCollectionChanged, () => { foreach (T item in items.ToList()) Add(item); },
                () => { foreach (T item in items.ToList()) Items.Add(item); });
        }

        public void RemoveRange(IEnumerable<T> items, bool suppressCollectionChanged = false)
        {
            Edit(suppressCollectionChanged, () => { foreach (T item in items.ToList()) Remove(item); },
                () => { foreach (T item in items.ToList()) Items.Remove(item); });
        }

        /// <summary>Puts items[i] at indices[i].</summary>
        public void SetRange(IList<int> indices, IList<T> items, bool suppressCollectionChanged = false)
        {
            Edit(suppressCollectionChanged, () => { for (int i = 0; i < indices.Count; i++) this[indices[i]] = items[i]; },
                () => { for (int i = 0; i < indices.Count; i++) Items[indices[i]] = items[i]; });
        }

        /// <summary>Replaces the whole content by the items.</summary>
        public void Set(IEnumerable<T> items, bool suppressCollectionChanged = false)
        {
            List<T> newItems = items.ToList();
            Edit(suppressCollectionChanged, () => { Clear(); foreach (T item in newItems) Add(item); },
                () => { Items.Clear(); foreach (T item in newItems) Items.Add(item); });
        }

        private void Edit(bool suppressCollectionChanged, Action withEvents, Action quietly)
        {
            if (!suppressCollectionChanged)
            {
                withEvents();
                return;
            }
            CheckReentrancy();
            quietly();
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(Count)));
            OnPropertyChanged(new PropertyChangedEventArgs("Item[]"));
            OnCollectionChanged(new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }
    }
}
