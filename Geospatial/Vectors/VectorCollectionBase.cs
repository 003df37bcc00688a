using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors
{
    /// <summary>
    /// A list of vector elements (lines, polygons or collections of them) with a spatial version:
    /// the version rises with every change to the list, and with the elements' own versions when
    /// they keep one.
    /// </summary>
    public abstract class VectorCollectionBase<T> : IList<T>, IReadOnlyList<T>, ISpatialVersion
    {
        protected readonly List<T> _elements;
        private long _listVersion = CollectionVersionTracker.InitialVersion;
        private Freezer _freezer;

        protected VectorCollectionBase()
        {
            _elements = new List<T>();
        }

        protected VectorCollectionBase(T element) : this()
        {
            _elements.Add(element);
        }

        protected VectorCollectionBase(IEnumerable<T> elements)
        {
            _elements = elements?.ToList() ?? new List<T>();
        }

        public long VersionXY
        {
            get
            {
                if (_freezer.IsFrozen) return _freezer.FrozenVersionXY;
                long v = System.Threading.Interlocked.Read(ref _listVersion);
                foreach (var e in _elements)
                    if (e is ISpatialVersion sv) v += sv.VersionXY;
                return v;
            }
        }

        public void FreezeOne() => _freezer.FreezeOne(this);
        public void ThawOne() => _freezer.ThawOne();

        /// <summary>
        /// Called after every change to the list; the version counts changes and the elements
        /// taken out, so a removal never gives back an earlier version.
        /// </summary>
        protected void OnListChanged(long removedVersions = 0) =>
            System.Threading.Interlocked.Add(ref _listVersion, 1 + removedVersions);

        private static long VersionOf(T e) => e is ISpatialVersion sv ? sv.VersionXY : 0;

        public T this[int index]
        {
            get => _elements[index];
            set
            {
                long old = VersionOf(_elements[index]);
                _elements[index] = value;
                OnListChanged(old);
            }
        }

        public int Count => _elements.Count;
        public bool IsReadOnly => false;

        public void Add(T item) { _elements.Add(item); OnListChanged(); }
        public void Insert(int index, T item) { _elements.Insert(index, item); OnListChanged(); }

        public void RemoveAt(int index)
        {
            long old = VersionOf(_elements[index]);
            _elements.RemoveAt(index);
            OnListChanged(old);
        }

        public bool Remove(T item)
        {
            int i = _elements.IndexOf(item);
            if (i < 0) return false;
            RemoveAt(i);
            return true;
        }

        public void Clear()
        {
            long old = _elements.Sum(VersionOf);
            _elements.Clear();
            OnListChanged(old);
        }

        public bool Contains(T item) => _elements.Contains(item);
        public int IndexOf(T item) => _elements.IndexOf(item);
        public void CopyTo(T[] array, int arrayIndex) => _elements.CopyTo(array, arrayIndex);
        public IEnumerator<T> GetEnumerator() => _elements.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _elements.GetEnumerator();
    }
}
