/*
 * Keeps key/int pairs in ascending key order inside one list and keeps ValueSum equal to the total
 * of the stored values. Lookups and insertions both go through the private BinarySearch, which
 * returns either the found index or the bitwise complement of the insertion point. Add rejects a
 * duplicate key with ArgumentException.
 */
namespace Geospatial.DataStructures
{
    using System;
    using System.Collections.Generic;

    public class MySortedList<TKey> where TKey : IComparable<TKey>
    {
        private List<KeyValuePair<TKey, int>> _sortedList;

        /// <summary>
        /// Updated by Add, by the indexer setter (by the difference between the old and new value)
        /// and by Clear.
        /// </summary>
        public int ValueSum;

        public MySortedList()
        {
            _sortedList = new List<KeyValuePair<TKey, int>>();
        }

        public MySortedList(int capacity)
        {
            _sortedList = new List<KeyValuePair<TKey, int>>(capacity);
        }

        public KeyValuePair<TKey, int> this[int index]
        {
            get => _sortedList[index];
            // The setter stores the pair as given without re-sorting, so a replacement key must
            // keep the list's order for later searches to stay correct.
            set
            {
                var diff = value.Value - _sortedList[index].Value;
                ValueSum += diff;
                _sortedList[index] = value;
            }
        }

        public int Count => _sortedList.Count;

        public void Add(KeyValuePair<TKey, int> item)
        {
            // Check whether the item is already there
            var index = BinarySearch(item.Key);
            if (index >= 0)
            {
                // If the item is already there, reject it
                if (_sortedList[index].Key.Equals(item.Key))
                {
                    throw new ArgumentException("Key already exists");
                }
            }

            if (index < 0)
            {
                var comparer = Comparer<TKey>.Default;

                // If there are items already
                if (_sortedList.Count > 0)
                {
                    // If the last item is smaller than the current item, then add simply
                    if (comparer.Compare(item.Key, _sortedList[_sortedList.Count - 1].Key) > 0)
                    {
                        _sortedList.Add(item);
                        ValueSum += item.Value;
                        return;
                    }
                }

                // Insert the item at its sorted position
                _sortedList.Insert(~index, item);
                ValueSum += item.Value;
            }
            else
            {
                // Reached only when the comparer reports a match but Equals does not; the item is
                // then placed before the matching entry.
                _sortedList.Insert(index, item);
                ValueSum += item.Value;
            }
        }

        public void Clear()
        {
            ValueSum = 0;
            _sortedList.Clear();
        }

        public bool ContainsKey(TKey item)
        {
            if (_sortedList.Count == 0)
            {
                return false;
            }

            var index = BinarySearch(item);
            if (index >= 0 && _sortedList[index].Key.Equals(item))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// A missing key gives a negative value, and its complement is the position where the key
        /// would be inserted.
        /// </summary>
        public int IndexOfKey(TKey item)
        {
            return BinarySearch(item);
        }

        /// <summary>
        /// Searches the range [index, index + length) of the sorted list; the argument checks throw
        /// before any comparison is made.
        /// </summary>
        private int BinarySearch(int index, int length, TKey value, IComparer<TKey> comparer)
        {
            if (_sortedList == null)
            {
                throw new ArgumentNullException("_sortedList");
            }

            if (index < 0 || length < 0)
            {
                throw new ArgumentOutOfRangeException((index < 0) ? "index" : "length");
            }

            if (_sortedList.Count - index < length)
            {
                throw new ArgumentException();
            }

            int lo = index;
            int hi = index + length - 1;
            while (lo <= hi)
            {
                // This midpoint form cannot overflow the way lo + hi could.
                int mid = lo + ((hi - lo) >> 1);
                int order = comparer.Compare(_sortedList[mid].Key, value);
                if (order == 0)
                {
                    return mid;
                }

                if (order < 0)
                {
                    lo = mid + 1;
                }
                else
                {
                    hi = mid - 1;
                }
            }

            // Example: keys 1, 3, 5 searched for 4 end with lo = 2, so -3 is returned, and Add
            // inserts at ~(-3) = 2.
            return ~lo;
        }

        private int BinarySearch(TKey value)
        {
            return BinarySearch(0, _sortedList.Count, value, Comparer<TKey>.Default);
        }
    }
}
