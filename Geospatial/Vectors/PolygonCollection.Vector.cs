using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Geospatial.DataStructures;
using Utility;

namespace Geospatial.Vectors
{
    /// <summary>
    /// The vector-collection side of PolygonCollection: extent, version, lock and spatial indexes.
    /// </summary>
    public partial class PolygonCollection
    {
        public PolygonCollection(IEnumerable<Polygon> polygons)
        {
            _polygonCollection = polygons.ToList();
            Init();
        }

        public ReaderWriterLock Lock { get; } = new ReaderWriterLock();

        public Extent Extent => ComputeExtent();

        /// <summary>Sum of the polygons' areas (overlaps counted in full).</summary>
        public double TotalArea => ComputeArea();

        private CollectionVersionTracker _tracker = new CollectionVersionTracker();
        private Freezer _freezer;

        /// <summary>
        /// Follows every polygon's own version and every change to the list.
        /// </summary>
        public long VersionXY => _freezer.IsFrozen ? _freezer.FrozenVersionXY : _tracker.GetVersion<Polygon>(_polygonCollection) + _listChanges;
        private long _listChanges;

        public void FreezeOne() => _freezer.FreezeOne(this);
        public void ThawOne() => _freezer.ThawOne();

        private void OnListChanged(params Polygon[] removed)
        {
            if (removed.Length > 0) _tracker.OnDeleted<Polygon>(removed);
            Interlocked.Increment(ref _listChanges);
        }

        private readonly Versioned<SpatialIndex<int>> _featureIndex = new();
        private readonly Versioned<SpatialIndex<FeatureSegmentSubset>> _segmentIndex = new();

        /// <summary>Polygon index per bin, rebuilt when the version changes.</summary>
        public SpatialIndex<int> GetSpatialIndex() =>
            _featureIndex.Get(VersionXY, () => VectorCollectionIndexes.BuildFeatureIndex<Polygon>(_polygonCollection));

        /// <summary>Segments per bin (polygon index and segment index), rebuilt when the version changes.</summary>
        public SpatialIndex<FeatureSegmentSubset> GetSegmentSpatialIndex() =>
            _segmentIndex.Get(VersionXY, () => VectorCollectionIndexes.BuildSegmentIndex<Polygon>(_polygonCollection));
    }
}
