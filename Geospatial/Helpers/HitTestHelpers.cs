/*
 * Hit testing around a point. Each helper first asks a SpatialIndex for nearby candidate elements,
 * then filters them with a caller-supplied predicate, distance or value function. Results come
 * back as a lazily filtered sequence, as a SortedList keyed by the ranking value, or as one best
 * element from a Try method that returns false when nothing qualifies. A null index gives an empty
 * result or false.
 */
using Geospatial.DataStructures;
using Geospatial.Vectors;
using Utility.Extensions;

namespace Geospatial.Helpers
{
    /// <summary>
    /// Distance order only works when HitTest is also given a distance function.
    /// </summary>
    public enum HitTestSortOrder
    {
        /// <summary>
        /// Hit test results are not sorted
        /// </summary>
        None,
        /// <summary>
        /// Hit test results are ordered by the distance of the feature to the hit position
        /// </summary>
        Distance,
        /// <summary>
        /// Hit test results are ordered by the index of the feature in the set
        /// </summary>
        Index,
    }
    public static class HitTestHelpers
    {
        public static IEnumerable<T> HitTest<T>(
            Point pt,
            SpatialIndex<T> spIdx,
            Func<T, Point, double, bool> hitTest,
            double hitDistance = double.NaN,
            Func<T, Point, double>? distanceTo = null,
            HitTestSortOrder sortOrder = HitTestSortOrder.None)
        {
            // The method is an iterator, so this check and every later step run only when the
            // result is enumerated.
            if (spIdx is null)
                yield break;

            // In Distance mode hitTest is never called; candidates are kept only if their distance
            // is below hitDistance, so distanceTo must not be null.
            if (sortOrder == HitTestSortOrder.Distance)
            {
                SortedList<double, T> idxs = HitTestByDistance(pt, spIdx, hitDistance, distanceTo!);
                foreach (KeyValuePair<double, T> idx in idxs)
                    yield return idx.Value;
            }
            else
            {
                IEnumerable<T> sp = spIdx.GetElements(pt, hitDistance);
                // Candidates are sorted by the default ordering of T before the predicate runs.
                if (sortOrder == HitTestSortOrder.Index)
                    sp = sp.OrderBy((i) => i);
                foreach (T candidateIdx in sp)
                {
                    if (hitTest(candidateIdx, pt, hitDistance))
                        yield return candidateIdx;
                }
            }
        }

        /// <summary>
        /// Keeps candidates whose getVal result is strictly below sufficientVal, keyed by that
        /// value. A later candidate with an equal value is dropped: values 2, 5, 2 with
        /// sufficientVal 4 give a single entry, 2, holding the first candidate.
        /// </summary>
        public static SortedList<K, T> HitTestBy<T, K>(
            Point pt,
            SpatialIndex<T> spIdx,
            double hitDistance,
            K sufficientVal,
            Func<T, Point, K> getVal,
            IComparer<K>? comparer = null)
        {
            if (spIdx is null)
                return [];

            IEnumerable<T> sp = spIdx.GetElements(pt, hitDistance);
            if (!sp.Any())
                return [];

            comparer ??= Comparer<K>.Default;
            SortedList<K, T> result = new(comparer);
            foreach (T candidateIdx in sp)
            {
                K val = getVal(candidateIdx, pt);
                if (comparer.Compare(val, sufficientVal) < 0 && !result.ContainsKey(val))
                    result.Add(val, candidateIdx);
            }
            return result;
        }

        /// <summary>
        /// Scans every candidate the index returns for the point, without a distance, and keeps
        /// those that pass sufficient. It reports the one with the smallest getVal; ties keep the
        /// earliest candidate because the comparison is strict.
        /// </summary>
        public static bool TryHitTestByBest<T, K, J>(
            Point pt,
            SpatialIndex<T> spIdx,
            K sufficientVal,
            Func<T, Point, K, bool> sufficient,
            Func<T, Point, J> getVal,
            IComparer<J> comparer,
            out (T, J) result)
        {
            result = default;
            if (spIdx is null)
                return false;
            IEnumerable<T> sp = spIdx.GetElements(pt);
            if (!sp.Any())
                return false;

            // first stays true until some candidate passes, and that also drives the false return
            // at the end.
            bool first = true;
            J current = default;
            T currentIdx = default;
            foreach (T candidateIdx in sp)
            {
                if (sufficient(candidateIdx, pt, sufficientVal))
                {
                    J val = getVal(candidateIdx, pt);
                    if (first || comparer.Compare(val, current) < 0)
                    {
                        first = false;
                        current = val;
                        currentIdx = candidateIdx;
                    }
                }
            }
            if (first)
                return false;
            result = (currentIdx, current);
            return true;
        }

        /// <summary>
        /// Works like HitTestBy with distance as the key: only distances strictly below hitDistance
        /// are kept, and equal distances keep the first candidate.
        /// </summary>
        public static SortedList<double, T> HitTestByDistance<T>(Point pt,
            SpatialIndex<T> spIdx,
            double hitDistance,
            Func<T, Point, double> distanceTo)
        {
            if (spIdx is null)
                return [];

            IEnumerable<T> sp = spIdx.GetElements(pt, hitDistance);
            if (!sp.Any())
                return [];

            SortedList<double, T> result = new(Comparer<double>.Default);
            foreach (T candidateIdx in sp)
            {
                double dist = distanceTo(candidateIdx, pt);
                if (dist < hitDistance && !result.ContainsKey(dist))
                    result.Add(dist, candidateIdx);
            }

            return result;
        }

        public static bool TryHitTestByBestDistance<T>(
            Point pt,
            SpatialIndex<T> spIdx,
            double hitDistance,
            Func<T, Point, double> distanceTo,
            out (T, double) result)
        {
            // The filter and the ranking use the same distance, so this finds the closest
            // candidate within hitDistance. distanceTo runs twice for each candidate that passes.
            return TryHitTestByBest(pt,
                spIdx,
                hitDistance,
                (candidate, a, b) => distanceTo(candidate, a) < b,
                distanceTo,
                Comparer<double>.Default,
                out result);
        }

        /// <summary>
        /// Unlike the other helpers, distanceTo here takes the point first and the element second.
        /// </summary>
        public static bool TryHitTestClosestFeature<T>(Point pt,
            double hitDistance,
            SpatialIndex<T> spIdx,
            Func<Point, T, double> distanceTo,
            out T nearestFeature)
        {
            //get the elements that may be near the hit.
            if (spIdx is null)
            {
                nearestFeature = default!;
                return false;
            }

            List<T> nearByIdxs = spIdx.GetElements(pt, hitDistance, false);
            //the the element that its center is the closest to be the feature to display.
            T closestIdx = default!;
            // double.MaxValue means nothing has been found yet. The method returns false unless
            // some distance is below hitDistance, and on equal distances the first candidate wins.
            double curHitDistance = double.MaxValue;
            for (int i = 0; i < nearByIdxs.Count; i++)
            {
                T candidateIdx = nearByIdxs[i];
                double dist = distanceTo(pt, candidateIdx);
                if (dist < hitDistance && dist < curHitDistance)
                {
                    closestIdx = candidateIdx;
                    curHitDistance = dist;
                }
            }

            nearestFeature = default!;
            if (curHitDistance == double.MaxValue)
                return false;

            nearestFeature = closestIdx;
            return true;
        }

        /// <summary>
        /// Picks the polygon with the smallest absolute area among those that contain the point or
        /// lie within hitDistance of it. For a point inside nested polygons of area 100 and 4, the
        /// index of the area-4 polygon is returned. Math.Abs keeps the sign of Area out of the
        /// ranking.
        /// </summary>
        public static bool TryHitTestByBestArea(
            this IReadOnlyList<Polygon> polygons,
            Point pt,
            SpatialIndex<int> spIdx,
            double hitDistance,
            out (int, double) result)
        {
            return HitTestHelpers.TryHitTestByBest(pt,
                spIdx,
                hitDistance,
                (idx, a, b) =>
                {
                    Polygon pg = polygons[idx];
                    if (pg.Contains(a))
                        return true;
                    double dist = pg.DistanceToPoint(a);
                    return dist < b;
                },
                (idx, _) => Math.Abs(polygons[idx].Area),
                Comparer<double>.Default,
                out result);
        }

        /// <summary>
        /// These overloads ignore hitDistance. A point hits only if the polygon contains it, an
        /// extent if it intersects the polygon's area, and a line if the polygon contains or
        /// intersects it.
        /// </summary>
        public static bool HitTest(this IReadOnlyPolygonCollection gons, int candidateIdx, Point point, double hitDistance)
            => HitTest(gons[candidateIdx], point, hitDistance);
        public static bool HitTest(Polygon pgon, Point point, double hitDistance)
            => pgon.Contains(point);
        public static bool HitTest(this IReadOnlyPolygonCollection gons, int candidateIdx, Extent ext, double hitDistance)
            => HitTest(gons[candidateIdx], ext, hitDistance);
        public static bool HitTest(Polygon pgon, Extent ext, double hitDistance)
            => pgon.AreaIntersects(ext);
        public static bool HitTest(this IReadOnlyPolygonCollection gons, int candidateIdx, Polyline line, double hitDistance)
            => HitTest(gons[candidateIdx], line, hitDistance);
        public static bool HitTest(Polygon pgon, Polyline line, double hitDistance)
            => pgon.ContainsOrIntersects(line);
    }
}
