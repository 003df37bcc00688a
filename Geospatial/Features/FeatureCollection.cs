/*
 * Holds an ordered, growable list of features beside an attribute table meant to carry one row per
 * feature. Each call that adds, inserts, removes or clears features makes the matching table call
 * at the same position, which keeps both aligned by index. Subclasses supply only the placeholder
 * that SetSize pads with.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Utility.Memory;

namespace Geospatial.Features
{
    //A list-based feature collection that can grow with the addition of things.
    public abstract class FeatureCollection<T> : IList<T>
    {
        #region Fields

        protected readonly List<T> _features;
        protected readonly Table _attrTable;

        #endregion

        #region Properties

        public Table AttributeTable => _attrTable;
        public int Count => _features.Count;
        public bool IsReadOnly => false;

        #endregion

        #region Constructors

        public FeatureCollection()
        {
            _features = new List<T>();
            _attrTable = new Table();
        }

        public FeatureCollection(IList<T> features)
        {
            // ToList copies the incoming list, so later changes to it do not reach this
            // collection; one row is then added per feature.
            _features = features.ToList();
            _attrTable = new Table();
            for (int i = 0; i < features.Count; i++)
            {
                _attrTable.AddNewRow();
            }
        }

        public FeatureCollection(IList<T> features, Table attrTable)
        {
            // Row i must belong to feature i, so 3 features with a 2-row table throw before
            // anything is stored.
            if (features.Count != attrTable.Rows.Count)
            {
                throw new ArgumentException();
            }
            _features = features.ToList();
            _attrTable = attrTable;
        }

        #endregion

        #region Functions

        public void Add(T feature)
        {
            _features.Add(feature);
            _attrTable.AddNewRow();
        }

        public void AddRange(IList<T> features)
        {
            for (var i = 0; i < features.Count; i++)
            {
                _features.Add(features[i]);
                _attrTable.AddNewRow();
            }
        }

        /// <summary>
        /// For Count 4 and newSize 7, three NullFeature results are appended through Add, each with
        /// a row; a smaller size throws and an equal one returns at once.
        /// </summary>
        public void SetSize(int newSize)
        {
            if (newSize < Count)
            {
                throw new Exception("Cannot set capacity lower than the current collection count.");
            }
            else if (newSize == Count) { return; }
            else
            {
                var dif = newSize - Count;
                for(int i = 0; i < dif; i++)
                {
                    Add(NullFeature());
                }
            }
        }

        protected abstract T NullFeature();

        #endregion

        #region IList implementation

        public int IndexOf(T item)
        {
            return _features.IndexOf(item);
        }

        public void Insert(int index, T item)
        {
            _features.Insert(index, item);
            // Inserting the row at the same index shifts later rows along with their features.
            _attrTable.InsertRow(index);
        }

        public void RemoveAt(int index)
        {
            _features.RemoveAt(index);
            _attrTable.RemoveRow(index);
        }

        public T this[int index]
        {
            get { return _features[index]; }
            // Replaces only the feature; the row at that index is left unchanged.
            set { _features[index] = value; }
        }

        public void Clear()
        {
            _features.Clear();
            _attrTable.ClearRows();
        }

        public bool Contains(T item)
        {
            return _features.Contains(item);
        }

        public void CopyTo(T[] array, int arrayIndex)
        {
            _features.CopyTo(array, arrayIndex);
        }

        public bool Remove(T item)
        {
            // Goes through RemoveAt so the row goes too; only the first equal item is removed.
            var i = IndexOf(item);
            if (i != -1) { RemoveAt(i); return true; }
            return false;
        }

        public System.Collections.Generic.IEnumerator<T> GetEnumerator()
        {
            return _features.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _features.GetEnumerator();
        }

        #endregion
    }
}
