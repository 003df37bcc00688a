using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Geospatial.DataStructures;
using Utility;

namespace Geospatial.Vectors
{
    /// <summary>
    /// A PolylineCollection instance is a list of polylines (a shapefile's line features, the
    /// parts of one multipart line, an edit layer's lines) with an extent, a version and spatial
    /// indexes; the static members find crossings between any lists of lines.
    /// </summary>
    public partial class PolylineCollection
    {
        private readonly List<Polyline> _lines;

        public PolylineCollection()
        {
            _lines = new List<Polyline>();
        }

        public PolylineCollection(IEnumerable<Polyline> polylines)
        {
            _lines = polylines?.ToList() ?? new List<Polyline>();
        }

        public ReaderWriterLock Lock { get; } = new ReaderWriterLock();

        public Extent Extent => _lines.Count == 0 ? Extent.NullExtent : Extent.Union(_lines.Where(l => l != null && l.Count > 0).Select(l => l.Extent));

        /// <summary>Sum of the lines' lengths.</summary>
        public double TotalLength => _lines.Where(l => l != null).Sum(l => l.ComputeLength());

        private CollectionVersionTracker _tracker = new CollectionVersionTracker();
        private Freezer _freezer;
        private long _listChanges;

        /// <summary>
        /// Follows every line's own version and every change to the list.
        /// </summary>
        public long VersionXY => _freezer.IsFrozen ? _freezer.FrozenVersionXY : _tracker.GetVersion<Polyline>(_lines) + _listChanges;

        public void FreezeOne() => _freezer.FreezeOne(this);
        public void ThawOne() => _freezer.ThawOne();

        private void OnListChanged(params Polyline[] removed)
        {
            if (removed.Length > 0) _tracker.OnDeleted<Polyline>(removed);
            Interlocked.Increment(ref _listChanges);
        }

        public Polyline this[int index]
        {
            get => _lines[index];
            set { var old = _lines[index]; _lines[index] = value; OnListChanged(old); }
        }

        public int Count => _lines.Count;
        public bool IsReadOnly => false;

        public void Add(Polyline item) { _lines.Add(item); OnListChanged(); }
        public void Insert(int index, Polyline item) { _lines.Insert(index, item); OnListChanged(); }

        public void RemoveAt(int index)
        {
            var old = _lines[index];
            _lines.RemoveAt(index);
            OnListChanged(old);
        }

        public bool Remove(Polyline item)
        {
            bool removed = _lines.Remove(item);
            if (removed) OnListChanged(item);
            return removed;
        }

        public void Clear()
        {
            var removed = _lines.ToArray();
            _lines.Clear();
            OnListChanged(removed);
        }

        public bool Contains(Polyline item) => _lines.Contains(item);
        public int IndexOf(Polyline item) => _lines.IndexOf(item);
        public void CopyTo(Polyline[] array, int arrayIndex) => _lines.CopyTo(array, arrayIndex);
        public IEnumerator<Polyline> GetEnumerator() => _lines.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => _lines.GetEnumerator();

        private readonly Versioned<SpatialIndex<int>> _featureIndex = new();
        private readonly Versioned<SpatialIndex<FeatureSegmentSubset>> _segmentIndex = new();

        /// <summary>Line index per bin, rebuilt when the version changes.</summary>
        public SpatialIndex<int> GetSpatialIndex() =>
            _featureIndex.Get(VersionXY, () => VectorCollectionIndexes.BuildFeatureIndex<Polyline>(_lines));

        /// <summary>Segments per bin (line index and segment index), rebuilt when the version changes.</summary>
        public SpatialIndex<FeatureSegmentSubset> GetSegmentSpatialIndex() =>
            _segmentIndex.Get(VersionXY, () => VectorCollectionIndexes.BuildSegmentIndex<Polyline>(_lines));
    }
}
