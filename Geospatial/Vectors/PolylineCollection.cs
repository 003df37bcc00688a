/*
 * Finds crossing points between polyline segments, either among the lines of one collection or
 * between two collections. The bulk finders put segments into the cells of a SpatialIndex keyed by
 * (polyline index, segment index), test only segments that share a cell, collect hits in
 * per-thread lists inside Parallel loops, and then merge the lists, dropping pairs found in more
 * than one cell. The subset finder instead walks the given segment ranges pair by pair, with a
 * tolerance on where along each segment a crossing may lie. GetCommonSpatialIndexRaster sizes one
 * grid for several collections, so that two indexes can share cells as the A/B finder requires.
 */
using Geospatial.DataStructures;
using Geospatial.Rasters;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Geospatial.Vectors
{
    public partial class PolylineCollection : IPolylineCollection, IList<Polyline>
    {
        /// <summary>
        /// Returns all intersections between all pairs of polylines in the given collection.
        /// </summary>
        /// <param name="plines"></param>
        /// <returns></returns>
        public static List<LineCollectionIntersection> GetAllIntersections<T>(IList<T> plines) where T : Polyline
        {
            List<LineCollectionIntersection> intersections = new List<LineCollectionIntersection>();
            // Each bin holds the (polyline index, segment index) pairs for the segments in one
            // cell. A null raster is passed here, whereas the A/B path supplies a common raster.
            SpatialIndex<Tuple<int, int>> segSpIx = SpatialIndex.ComputeSegmentSpatialIndex(plines, null);

            // There is one list per worker thread, so the parallel loop adds hits without locking.
            // trackAllValues is true because the merge below reads Values, which ThreadLocal only
            // allows when it tracks values.
            var tlLineIntersectionList = new System.Threading.ThreadLocal<List<LineCollectionIntersection>>(
                () => { return new List<LineCollectionIntersection>(); }, true);
            Parallel.ForEach(segSpIx.Bins, (List<Tuple<int, int>> bin) =>
            {
                // Bins are independent, so each one runs on whatever thread picks it up. An empty
                // bin holds no pairs to test.
                if (bin.Count == 0) { return; }

                List<LineCollectionIntersection> localLineIntersectionList = tlLineIntersectionList.Value;
                // Each unordered pair in the bin is tested once here, because b always comes after
                // a. A pair whose segments span several cells is met again in every bin they
                // share.
                for (int aIdx = 0; aIdx < bin.Count - 1; aIdx++)
                {
                    Tuple<int, int> segIx = bin[aIdx];

                    int aPolylineIdx = segIx.Item1;
                    int aSegmentIdx = segIx.Item2;
                    Segment aSeg = plines[aPolylineIdx].Segments[aSegmentIdx];

                    for (int bIdx = aIdx + 1; bIdx < bin.Count; bIdx++)
                    {
                        Tuple<int, int> segIxB = bin[bIdx];
                        int bPolylineIdx = segIxB.Item1;
                        int bSegmentIdx = segIxB.Item2;
                        Polyline bPolyline = plines[bPolylineIdx];

                        // Within one polyline, a segment is not tested against itself or against
                        // its next and previous segments, which share a vertex with it.
                        if (aPolylineIdx == bPolylineIdx)
                        {
                            int bNextSegmentIdx = bPolyline.NextSegmentIndex(bSegmentIdx);
                            int bPrevSegmentIdx = bPolyline.PreviousSegmentIndex(bSegmentIdx);

                            if (aSegmentIdx == bSegmentIdx || aSegmentIdx == bNextSegmentIdx ||
                                aSegmentIdx == bPrevSegmentIdx) { continue; /* intentionally same/coincident polyline segments */ }
                        }

                        Segment bSeg = bPolyline.Segments[bSegmentIdx];
                        double ax, ay, aInt, bInt;
                        // Tolerance 1e-6 is passed to Intersects. aInt and bInt are the positions
                        // along each segment and are stored with the segment indexes.
                        if (aSeg.Intersects(bSeg, out ax, out ay, out aInt, out bInt, 1e-6))
                        {
                            LineIntersection intersection = new LineIntersection(ax, ay, aSegmentIdx, aInt, bSegmentIdx, bInt);
                            localLineIntersectionList.Add(new LineCollectionIntersection(intersection, aPolylineIdx, bPolylineIdx));
                        }
                    }
                }
            });


            // The key does not depend on which side is A: the lower polyline index goes first, or
            // for one polyline the lower segment index. For example, hits recorded as (5,2 | 3,7)
            // and (3,7 | 5,2) both become (3,7,5,2), so the second is dropped, and the kept entry
            // keeps its own A/B orientation.
            HashSet<Tuple<int, int, int, int>> intersectionSet = new HashSet<Tuple<int, int, int, int>>();
            // Result order follows the per-thread lists, and which thread handled which bin can
            // vary between runs, so the order of the returned list is not fixed.
            foreach (var lineIntersectionLists in tlLineIntersectionList.Values)
            {
                foreach (var lineIntersection in lineIntersectionLists)
                {
                    int aPolylineIndex = lineIntersection.APolylineIndex;
                    int bPolylineIndex = lineIntersection.BPolylineIndex;
                    int aPolylineSegmentIndex = lineIntersection.Intersection.AIntersection.SegmentIndex;
                    int bPolylineSegmentIndex = lineIntersection.Intersection.BIntersection.SegmentIndex;

                    Tuple<int, int, int, int> aOrderedPair;
                    if (aPolylineIndex < bPolylineIndex)
                    {
                        aOrderedPair = new Tuple<int, int, int, int>(aPolylineIndex, aPolylineSegmentIndex, bPolylineIndex, bPolylineSegmentIndex);
                    }
                    else if (aPolylineIndex > bPolylineIndex)
                    {
                        aOrderedPair = new Tuple<int, int, int, int>(bPolylineIndex, bPolylineSegmentIndex, aPolylineIndex, aPolylineSegmentIndex);
                    }
                    else if (aPolylineSegmentIndex < bPolylineSegmentIndex)
                    {
                        aOrderedPair = new Tuple<int, int, int, int>(aPolylineIndex, aPolylineSegmentIndex, bPolylineIndex, bPolylineSegmentIndex);
                    }
                    else
                    {
                        aOrderedPair = new Tuple<int, int, int, int>(bPolylineIndex, bPolylineSegmentIndex, aPolylineIndex, aPolylineSegmentIndex);
                    }

                    if (intersectionSet.Add(aOrderedPair))
                    {
                        intersections.Add(lineIntersection);
                    }
                }
            }

            return intersections;
        }

        /// <summary>
        /// Crossings between the given segments of the given lines (getLine(state, Fid) gives a
        /// subset's line). Two segments of one line are tested only with selfIntersections, and
        /// never when they are neighbours. A crossing counts where it lies within intersectTolerance
        /// of each segment's length from its start and from its end (1 takes the ends too); one
        /// crossing met through two segments is listed once.
        /// </summary>
        public static List<LineCollectionIntersection> GetAllIntersections<TState>(IList<FeatureSegmentSubset> subsets, TState state,
            Func<TState, int, Polyline> getLine, bool selfIntersections, double intersectTolerance)
        {
            const double eps = 1e-6;
            // With intersectTolerance 1, within accepts t from -1e-6 to 1+1e-6, which is the whole
            // segment. With 0.9 it accepts 0.1-1e-6 to 0.9+1e-6, dropping crossings near either
            // end. With 0.4 the bounds are 0.6 and 0.4, so nothing passes.
            bool within(double t) => t >= 1 - intersectTolerance - eps && t <= intersectTolerance + eps;
            var retn = new List<LineCollectionIntersection>();
            for (int a = 0; a < subsets.Count; a++)
            {
                var la = getLine(state, subsets[a].Fid);
                // With selfIntersections, b starts at a, so a subset is also tested against
                // itself; otherwise only later subsets are used.
                for (int b = selfIntersections ? a : a + 1; b < subsets.Count; b++)
                {
                    bool same = subsets[a].Fid == subsets[b].Fid;
                    // Without selfIntersections, two different subsets that have the same Fid are
                    // also skipped, not just a subset paired with itself.
                    if (same && !selfIntersections) continue;
                    var lb = getLine(state, subsets[b].Fid);
                    // Ranges are inclusive at both ends. Every segment in a's ranges meets every
                    // segment in b's ranges, so the cost grows with the product of the range
                    // lengths.
                    foreach (var ra in subsets[a].Ranges)
                    for (int sa = ra.Start; sa <= ra.End; sa++)
                    foreach (var rb in subsets[b].Ranges)
                    for (int sb = rb.Start; sb <= rb.End; sb++)
                    {
                        // For one line, sb <= sa keeps each segment pair once and excludes a
                        // segment tested against itself. Neighbours, found through la, are
                        // skipped. This also applies between two different subsets of the same
                        // Fid.
                        if (same && (sb <= sa || sb == la.NextSegmentIndex(sa) || sb == la.PreviousSegmentIndex(sa))) continue;
                        // eps serves both as the Intersects tolerance and as the slack in within.
                        // ta and tb must each pass within.
                        if (!la.Segments[sa].Intersects(lb.Segments[sb], out double x, out double y, out double ta, out double tb, eps) || !within(ta) || !within(tb)) continue;
                        var pt = new Point(x, y);
                        // This is a linear scan of all results so far. A crossing within eps of a
                        // kept one for the same Fid pair in the same A/B order is dropped, such as
                        // a vertex crossing reached through both segments that meet there. A pair
                        // in reversed A/B order is not matched.
                        if (retn.Any(r => r.APolylineIndex == subsets[a].Fid && r.BPolylineIndex == subsets[b].Fid && r.Intersection.Point.DistanceTo(pt) <= eps)) continue;
                        // The stored segment indexes are the raw sa and sb with their ta and tb;
                        // unlike the A/B finder, no crossing is moved to the next segment here.
                        retn.Add(new LineCollectionIntersection(new LineIntersection(x, y, sa, ta, sb, tb), subsets[a].Fid, subsets[b].Fid));
                    }
                }
            }
            return retn;
        }

        /// <summary>
        /// Returns a reasonable raster for computing the spatial index for the given polyline arrays. 
        /// </summary>
        /// <param name="plCollections"></param>
        /// <returns></returns>
        public static RasterDefinition GetCommonSpatialIndexRaster(params IList<Polyline>[] plCollections)
        {
            // This is the extent of every polyline in every collection, built as a union per
            // collection and then a union of those; it is then passed to RatioAroundCenter with
            // 1.01.
            Extent אUבExtent = Extent.Union(plCollections.Select<IList<Polyline>, Extent>((collection) => { return Extent.Union(collection); }));
            Extent ex = אUבExtent.RatioAroundCenter(1.01);

            // The bin count comes from the largest collection's segment total, with null polylines
            // counting as 0. For example, collections with 500 and 2000 segments give
            // ReasonableBinCount(2000).
            int approximateBinCount = SpatialIndex.ReasonableBinCount(plCollections.Max(collection => collection.Sum(pl => pl?.SegmentCount ?? 0)));

            return RasterDefinition.ComputeBoundingRaster(ex, approximateBinCount);
        }

        /// <summary>
        /// Builds both indexes on one shared grid, so the raster equality check in the other
        /// overload passes.
        /// </summary>
        public static List<LineCollectionIntersection> GetABIntersections(IList<Polyline> aPolylines, IList<Polyline> bPolylines)
        {
            // Both indexes built from this definition share cells, so bin i in one covers the same
            // area as bin i in the other.
            RasterDefinition commonSpatialIndexRaster = GetCommonSpatialIndexRaster(aPolylines, bPolylines);
            var aSpIx = SpatialIndex.ComputeSegmentSpatialIndex<Polyline>(aPolylines, commonSpatialIndexRaster);
            var bSpIx = SpatialIndex.ComputeSegmentSpatialIndex<Polyline>(bPolylines, commonSpatialIndexRaster);
            return GetABIntersections(aPolylines, bPolylines, aSpIx, bSpIx);
        }

        /// <summary>
        /// Tests each A segment against each B segment that shares a cell with it; neither
        /// collection is tested against itself. Results carry the A polyline index as
        /// APolylineIndex.
        /// </summary>
        public static List<LineCollectionIntersection> GetABIntersections(IList<Polyline> aPolylines, IList<Polyline> bPolylines, SpatialIndex<Tuple<int, int>> aSpatialIndex, SpatialIndex<Tuple<int, int>> bSpatialIndex)
        {
            // Bins are matched by index, so bin i only means the same cell in both indexes when
            // the rasters are equal.
            if(!aSpatialIndex.Raster.EqualRasterDefinition(bSpatialIndex.Raster))
            {
                throw new Exception("Spatial Indexes must use the same RasterDefinition to find AB intersections.");
            }

            var space = aSpatialIndex.Raster;
            var tlLineIntersectionList = new System.Threading.ThreadLocal<List<LineCollectionIntersection>>(()=> { return new List<LineCollectionIntersection>();},true);
            
            // binIdx runs over the raster's cells and picks the same cell from both indexes.
            Parallel.For(0, space.CellCount, (binIdx) =>
            {
                List<Tuple<int, int>> aIndexes = aSpatialIndex.Bins[binIdx];
                List<Tuple<int, int>> bIndexes = bSpatialIndex.Bins[binIdx];
                if (aIndexes.Count == 0 || bIndexes.Count == 0) { return; } // Then a number 1/binCount*100% of intersection checks can be Avoided.

                List<LineCollectionIntersection> localIntersectionList = tlLineIntersectionList.Value;
                for (var aIdx = 0; aIdx < aIndexes.Count; aIdx++)
                {
                    var aSegIx = aIndexes[aIdx];
                    var aPlIdx = aSegIx.Item1;
                    var aSIdx = aSegIx.Item2;
                    var aPl = aPolylines[aPlIdx];
                    var aSeg = aPl.Segments[aSIdx];

                    for (var bIdx = 0; bIdx < bIndexes.Count; bIdx++)
                    {
                        var bSegIx = bIndexes[bIdx];
                        var bPlIdx = bSegIx.Item1;
                        var bSIdx = bSegIx.Item2;
                        var bPl = bPolylines[bPlIdx];
                        var bSeg = bPl.Segments[bSIdx];

                        double aIntersectionPositionOnSegA, xIntersection, yIntersection, aIntersectionPositionOnSegB;
                        // The tolerance here is 1e-5, and the same value is used below to snap
                        // positions.
                        if (aSeg.Intersects(bSeg, out xIntersection, out yIntersection, out aIntersectionPositionOnSegA, out aIntersectionPositionOnSegB, 1e-5))
                        {
                            var aIntersectionSIdx = aSIdx;
                            // A crossing at the end of an A segment is moved to the start of the
                            // next segment, so a vertex hit through both segments gets one key.
                            // For example, segment 3 at t 0.999996 becomes segment 4 at t 0, which
                            // matches the hit from segment 4 at t 0.000002 once that is set to 0.
                            // The last segment keeps its t near 1.
                            if (Math.Abs(aIntersectionPositionOnSegA - 1) < 1e-5 && aIntersectionSIdx < aPl.SegmentCount - 1)
                            {
                                aIntersectionSIdx += 1;
                                aIntersectionPositionOnSegA = 0;
                            }
                            else if (aIntersectionPositionOnSegA < 1e-5)
                            {
                                aIntersectionPositionOnSegA = 0;
                            }
                            // B gets the same snapping. bSIdx is a local of this iteration, so
                            // changing it only affects the record for this hit.
                            if (Math.Abs(aIntersectionPositionOnSegB - 1) < 1e-5 && bSIdx < bPl.SegmentCount - 1)
                            {
                                bSIdx += 1;
                                aIntersectionPositionOnSegB = 0;
                            }
                            else if (aIntersectionPositionOnSegB < 1e-5)
                            {
                                aIntersectionPositionOnSegB = 0;
                            }
                            LineIntersection intersection = new LineIntersection(xIntersection, yIntersection, aIntersectionSIdx, aIntersectionPositionOnSegA, bSIdx, aIntersectionPositionOnSegB);
                            localIntersectionList.Add(new LineCollectionIntersection(intersection, aPlIdx, bPlIdx));
                        }
                    }
                }
            });

            List<LineCollectionIntersection> intersections = new List<LineCollectionIntersection>();
            HashSet<Tuple<int, int, int, int>> intersectionSet = new HashSet<Tuple<int, int, int, int>>();
            foreach (var localList in tlLineIntersectionList.Values)
            {
                foreach (var lineIntersection in localList)
                {
                    int aPolylineIndex = lineIntersection.APolylineIndex;
                    int bPolylineIndex = lineIntersection.BPolylineIndex;
                    int aPolylineSegmentIndex = lineIntersection.Intersection.AIntersection.SegmentIndex;
                    int bPolylineSegmentIndex = lineIntersection.Intersection.BIntersection.SegmentIndex;

                    // The key is (A polyline, B polyline, A segment, B segment) and keeps A and B
                    // apart, since the two sides come from different collections. It drops pairs
                    // met in several cells and vertex hits merged by the snapping above.
                    var orderedPair = new Tuple<int,int,int,int>(aPolylineIndex, bPolylineIndex, aPolylineSegmentIndex, bPolylineSegmentIndex);
                    if (intersectionSet.Add(orderedPair))
                    {
                        intersections.Add(lineIntersection);
                    }
                }
            }
            return intersections;
        }
    }
}
