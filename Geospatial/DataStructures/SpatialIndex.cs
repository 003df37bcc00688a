/*
 * Provides the abstract base of the generic spatial index, which holds the shared bin raster, plus
 * static builders that size and fill a SpatialIndex<T>. Each builder computes an extent, picks a
 * bin count with ReasonableBinCount, creates the index, then adds each point, segment or extent
 * keyed by its position in the input list. NearestPoint queries such a point index and resolves
 * the keys back against that same list. An extension method adds points the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Utility.Extensions;

namespace Geospatial.DataStructures
{
    /// <summary>
    /// Interfaceless specialized spatial index to reduce dependency problems
    /// </summary>
    public abstract class SpatialIndex
    {
        /// <summary>
        /// Resizing in the generic index replaces this definition, so a reference cached before a
        /// resize no longer matches the bins.
        /// </summary>
        public RasterDefinition Raster { get; protected set; }

        #region Static

        /// <summary>
        /// Segment rasterizing operator for FeatureSegmentSubset indexes. state is (index, feature
        /// id, segment index); a cell whose last entry is the same feature gets the segment merged
        /// into that entry, any other cell a new entry.
        /// </summary>
        public static void RasterizeFSSOperator(int cell, (SpatialIndex<FeatureSegmentSubset> index, int fid, int segIdx) state)
        {
            // Appending is what makes the merge work: only the bin's last entry is checked, so
            // consecutive segments of one feature collapse into a single entry, while another
            // feature added in between starts a fresh entry.
            var bin = state.index.Bins[cell];
            var fss = new FeatureSegmentSubset(state.segIdx, state.segIdx) { Fid = state.fid };
            // For example, segments 3 and then 4 of feature 7 crossing the same cell leave one
            // entry, built by merging the (4,4) subset into the (3,3) one.
            if (bin.Count > 0 && bin[^1].Fid == state.fid) bin[^1] = bin[^1].Merge(fss);
            else bin.Add(fss);
        }

        public static int ReasonableBinCount(int numValues)
        {
            // Roughly one bin per 32 values, clamped to 1..4096: 100 values give 3 bins, 10 values
            // give 0 and are raised to 1, and 200000 values give 6250 and are capped at 4096.
            return Math.Max(1, Math.Min(4096, (int)(numValues / 32.0))); // this is overkill relative to the resizing scheme; using these extent values is dangerous, so there are limits to how protective this can be
        }


        /// <summary>
        /// Construct a spatial index from points...the index values are the point indexes so requests on the index
        /// can be properly equated back to the pts array
        /// </summary>
        public static SpatialIndex<int> FromPoints(IList<Point> pts)
        {
            // Keys are positions in pts, so query results index straight back into the same list.
            var si = new SpatialIndex<int>(PointExtensionMethods.ComputeExtent(pts), ReasonableBinCount(pts.Count));
            for (int a = 0; a < pts.Count; a++)
                si.Add(pts[a], a);
            return si;
        }

        public static SpatialIndex<int> ComputeSegmentSpatialIndex(Polyline polyline)
        {
            var ext = polyline.ComputeExtent();
            var cnt = polyline.Segments.Count;
            var spidx = new SpatialIndex<int>(ext, ReasonableBinCount(cnt));
            for (int a = 0; a < cnt; a++)
                spidx.Add(polyline.Segments[a], a);
            return spidx;
        }

        public static SpatialIndex<Tuple<int, int>> ComputeSegmentSpatialIndex<T>(IList<T> plines, RasterDefinition rasterDef = null) where T : Polyline
        {
            SpatialIndex<Tuple<int, int>> spidx = null;
            if (rasterDef != null)
            {
                spidx = new SpatialIndex<Tuple<int, int>>(rasterDef);
            }
            else
            {
                // With no raster and no polylines, the result is the one-bin unit-square index.
                if (plines.Count == 0) { return SpatialIndex<Tuple<int, int>>.DefaultSpatialIndex(); }
                var ext = Extent.Union(plines);
                // Growing the union by 1% around its center makes the raster extend slightly past
                // the outermost segments.
                var enlarged = ext.RatioAroundCenter(1.01);
                // Null polylines count as zero segments here and are skipped when adding below.
                var cnt = plines.Sum(pl => ((Polyline)pl)?.SegmentCount ?? 0);
                spidx = new SpatialIndex<Tuple<int, int>>(enlarged, ReasonableBinCount(cnt));
            }

            for (int a = 0; a < plines.Count; a++)
            {
                var pl = plines[a];
                if (pl != null)
                {
                    for (int b = 0; b < pl.SegmentCount; b++)
                    {
                        var seg = pl.Segments[b];
                        // The key is (polyline position, segment position within it).
                        spidx.Add(seg, new Tuple<int, int>(a, b));
                    }
                }
            }
            return spidx;
        }

        public static SpatialIndex<Tuple<int, int>> ComputeSegmentSpatialIndex<T>(List<T> plines, RasterDefinition rasterDef = null) where T : Polyline
        {
            // The cast selects the IList overload; passing the List unchanged would resolve back
            // to this same method.
            return SpatialIndex.ComputeSegmentSpatialIndex((IList<T>)plines, rasterDef);
        }
        /// <summary>
        /// Same body as the IList overload, for callers holding only an IReadOnlyList.
        /// </summary>
        public static SpatialIndex<Tuple<int, int>> ComputeSegmentSpatialIndex<T>(IReadOnlyList<T> plines, RasterDefinition rasterDef = null) where T : Polyline
        {
            SpatialIndex<Tuple<int, int>> spidx = null;
            if (rasterDef != null)
            {
                spidx = new SpatialIndex<Tuple<int, int>>(rasterDef);
            }
            else
            {
                if (plines.Count == 0) { return SpatialIndex<Tuple<int, int>>.DefaultSpatialIndex(); }
                var ext = Extent.Union(plines);
                var enlarged = ext.RatioAroundCenter(1.01);
                var cnt = plines.Sum(pl => ((Polyline)pl)?.SegmentCount ?? 0);
                spidx = new SpatialIndex<Tuple<int, int>>(enlarged, ReasonableBinCount(cnt));
            }

            for (int a = 0; a < plines.Count; a++)
            {
                var pl = plines[a];
                if (pl != null)
                {
                    for (int b = 0; b < pl.SegmentCount; b++)
                    {
                        var seg = pl.Segments[b];
                        spidx.Add(seg, new Tuple<int, int>(a, b));
                    }
                }
            }
            return spidx;
        }

        public static SpatialIndex<int> FromPolygons(IList<Polygon> polygons)
        {
            // Null or empty input yields null, not an empty index.
            if (polygons.IsNullOrEmpty()) { return null; }
            var si = new SpatialIndex<int>(Extent.Union(polygons), ReasonableBinCount(polygons.Sum(pl => pl.SegmentCount)));
            for (int a = 0; a < polygons.Count; a++)
            {
                var poly = polygons[a];
                // Polygons are binned by bounding box, so queries return polygons whose box, not
                // necessarily their outline, reaches the cells.
                si.Add(poly.ComputeExtent(), a);
            }
            return si;
        }

        public static SpatialIndex<int> FromExtents(IList<Extent> extents)
        {
            // Null or empty input yields null, not an empty index.
            if (extents.IsNullOrEmpty()) { return null; }
            SpatialIndex<int> si = new SpatialIndex<int>(Extent.Union(extents), ReasonableBinCount(extents.Count));
            for (int a = 0; a < extents.Count; a++)
                si.Add(extents[a], a);
            return si;
        }

        public static int NearestPoint(SpatialIndex<int> spIdx, IList<Point> points, Point queryPoint, double maxReach, out double actualDistance)
        {
            // The query covers whole bins around a square of half-width maxReach, so candidates
            // can lie farther than maxReach and are checked by true distance.
            var initial = spIdx.GetElements(queryPoint, maxReach);
            actualDistance = double.MaxValue;
            if (initial.Count == 0) { return -1; }

            // Holds the key of the nearest point, not a distance; it stays -1 until a candidate is
            // seen.
            var minDist = -1;
            foreach (var neighbor in initial)
            {
                var pt = points[neighbor];
                var d = pt.DistanceTo(queryPoint);
                if (d < actualDistance)
                {
                    minDist = neighbor;
                    actualDistance = d;
                }
            }

            // A box-corner candidate can be nearest yet out of reach: with maxReach 1, a point at
            // offset (0.9, 0.9) lies about 1.27 away and yields -1.
            if (actualDistance <= maxReach) { return minDist; }
            else
            {
                actualDistance = double.MaxValue;
                return -1;
            }
        }
        #endregion

        protected SpatialIndex() { }
    }

    public static class SpatialIndexExtensions
    {
        /// <summary>
        /// Each point is keyed by its position in the list, so coincident points keep separate
        /// keys.
        /// </summary>
        public static void AddRange(this SpatialIndex<int> spIdx, IList<Point> points)
        {
            for (int a = 0; a < points.Count; a++)
                spIdx.Add(points[a], a);
        }

    }
}
