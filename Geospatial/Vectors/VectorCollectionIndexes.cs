using System.Collections.Generic;
using Geospatial.DataStructures;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Spatial indexes over a list of lines or polygons, as the vector collections hand them out.
    /// </summary>
    public static class VectorCollectionIndexes
    {
        /// <summary>
        /// Feature index: each bin holds the indexes of the features that reach it (a polygon by
        /// its area, a line by its segments). An empty list gives the default index.
        /// </summary>
        public static SpatialIndex<int> BuildFeatureIndex<T>(IReadOnlyList<T> features) where T : Polyline
        {
            if (features.Count == 0) return SpatialIndex<int>.DefaultSpatialIndex();
            var index = new SpatialIndex<int>(UnionExtent(features));
            for (int i = 0; i < features.Count; i++)
            {
                var f = features[i];
                if (f == null || f.Count == 0) continue;
                if (f is Polygon pg) index.Add(pg, i);
                else index.Add(f, i);
            }
            return index;
        }

        /// <summary>
        /// Segment index: each bin holds, per segment reaching it, the feature index (Fid) and the
        /// segment's index within the feature as a one-segment range.
        /// </summary>
        public static SpatialIndex<FeatureSegmentSubset> BuildSegmentIndex<T>(IReadOnlyList<T> features) where T : Polyline
        {
            if (features.Count == 0) return SpatialIndex<FeatureSegmentSubset>.DefaultSpatialIndex();
            var index = new SpatialIndex<FeatureSegmentSubset>(UnionExtent(features));
            for (int i = 0; i < features.Count; i++)
            {
                var f = features[i];
                if (f == null) continue;
                for (int s = 0; s < f.SegmentCount; s++)
                    index.Add(f.Segments[s], new FeatureSegmentSubset(s, s) { Fid = i });
            }
            return index;
        }

        private static Extent UnionExtent<T>(IReadOnlyList<T> features) where T : Polyline
        {
            var list = new List<Extent>(features.Count);
            foreach (var f in features)
                if (f != null && f.Count > 0) list.Add(f.Extent);
            return Extent.Union(list);
        }
    }
}
