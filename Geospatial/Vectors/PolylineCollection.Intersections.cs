using Geospatial.DataStructures;
using Geospatial.Vectors.Intersections;

namespace Geospatial.Vectors
{
    public partial class PolylineCollection
    {
        /// <summary>
        /// Crossings between the lines, each pair of segments once (A before B in line order).
        /// segmentIndex (Fid = line index) is used when given, else built; with indexIntersections
        /// false every pair of segments is tested. selfIntersections keeps crossings within one
        /// line, where touching neighbouring segments count only with fragmentLines. A crossing is
        /// kept when its fraction along both segments lies within [1 - intersectTolerance,
        /// intersectTolerance], so 0.999 leaves out lines that only touch at segment ends.
        /// sortIntersections orders them by line, segment and fraction along A.
        /// </summary>
        public static List<LineCollectionIntersection> GetAllIntersections<T>(IList<T> lines,
            SpatialIndex<FeatureSegmentSubset> segmentIndex, bool selfIntersections,
            double intersectTolerance = 1.0, bool indexIntersections = true,
            bool sortIntersections = false, bool fragmentLines = false) where T : Polyline
        {
            var result = new List<LineCollectionIntersection>();
            var tested = new HashSet<(int, int, int, int)>();
            double lo = Math.Min(1 - intersectTolerance, intersectTolerance), hi = Math.Max(1 - intersectTolerance, intersectTolerance);
            if (indexIntersections && segmentIndex == null)
                segmentIndex = VectorCollectionIndexes.BuildSegmentIndex(lines.ToList());

            IEnumerable<(int line, int seg)> Candidates(Segment s)
            {
                if (!indexIntersections)
                {
                    for (int b = 0; b < lines.Count; b++)
                        for (int sb = 0; sb < (lines[b]?.SegmentCount ?? 0); sb++) yield return (b, sb);
                    yield break;
                }
                foreach (var fss in segmentIndex.GetElements(s))
                    if (fss.Fid < lines.Count && fss.Ranges != null)
                        foreach (int sb in fss) yield return (fss.Fid, sb);
            }

            for (int a = 0; a < lines.Count; a++)
            {
                var la = lines[a];
                if (la == null) continue;
                for (int sa = 0; sa < la.SegmentCount; sa++)
                {
                    Segment segA = la.Segments[sa];
                    foreach (var (b, sb) in Candidates(segA))
                    {
                        if (b < a || (b == a && sb <= sa) || !tested.Add((a, sa, b, sb))) continue;
                        if (b == a && (!selfIntersections ||
                            (!fragmentLines && (la.NextSegmentIndex(sa) == sb || la.PreviousSegmentIndex(sa) == sb)))) continue;

                        if (!segA.Intersects(lines[b].Segments[sb], out double x, out double y, out double ta, out double tb, 1e-6)) continue;
                        if (ta < lo || ta > hi || tb < lo || tb > hi) continue;
                        result.Add(new LineCollectionIntersection(new LineIntersection(x, y, sa, ta, sb, tb), a, b));
                    }
                }
            }

            if (sortIntersections)
                result.Sort((p, q) =>
                {
                    int c = p.APolylineIndex.CompareTo(q.APolylineIndex);
                    if (c == 0) c = p.Intersection.AIntersection.SegmentIndex.CompareTo(q.Intersection.AIntersection.SegmentIndex);
                    if (c == 0) c = p.Intersection.AIntersection.Fraction.CompareTo(q.Intersection.AIntersection.Fraction);
                    return c;
                });
            return result;
        }
    }

    public partial class PointCollection
    {
        /// <summary>
        /// Pairs of items whose points lie within tolerance of each other, each pair once (A before
        /// B). index (keys = item indexes) narrows the search when given.
        /// </summary>
        public static List<PointIntersection> GetAllIntersections<T>(IList<T> items, Func<T, Point> getPoint,
            double tolerance, SpatialIndex<int> index = null)
        {
            var result = new List<PointIntersection>();
            for (int a = 0; a < items.Count; a++)
            {
                Point pa = getPoint(items[a]);
                IEnumerable<int> candidates = index == null
                    ? Enumerable.Range(a + 1, items.Count - a - 1)
                    : index.GetElements(pa, tolerance).Distinct();
                foreach (int b in candidates)
                    if (b > a && b < items.Count && pa.DistanceTo(getPoint(items[b])) <= tolerance)
                        result.Add(new PointIntersection { APointIndex = a, BPointIndex = b });
            }
            return result;
        }
    }
}
