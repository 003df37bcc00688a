/*
 * Provides spatial indexes over segment subsets and over integer keys, both from
 * Geospatial.DataStructures.
 */
using Geospatial.DataStructures;

namespace Geospatial.Vectors {
    public interface ISpatiallyIndexedSegmentCollection {
        Geospatial.DataStructures.SpatialIndex<FeatureSegmentSubset> GetSegmentSpatialIndex();
        Geospatial.DataStructures.SpatialIndex<int> GetSpatialIndex();
    }
}
