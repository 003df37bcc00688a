using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Helpers;
using Utility.Progress;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Constrained half of the factory. Inputs are gathered with AddPerimeter, AddBreakline(s) and
    /// ComputeTIN(reporter). Every input segment becomes a chain of constrained TIN edges, kept in
    /// per-edge tables (smaller point index first) that map the edge to the index of the perimeter
    /// or breakline it came from. An edge is forced in by retriangulating the triangles it crosses
    /// (_retriangulateConstrainedFace) or else by splitting the crossed edges; a crossed edge that is
    /// itself constrained is always split, so both constraints keep their own index on either side.
    /// Triangles outside the perimeters (even-odd) are flagged deleted.
    /// </summary>
    public partial class DelaunayTinFactory
    {
        protected readonly List<Polygon> _polygons = new();
        protected Dictionary<(int, int), int> _perimConstraints = new();
        protected Dictionary<(int, int), int> _blineConstraints = new();
        /// <summary>
        /// True: the triangles a constraint crosses are replaced by a Delaunay triangulation of the
        /// two sides, adding no points. False: each crossed edge is split where the constraint
        /// crosses it.
        /// </summary>
        protected bool _retriangulateConstrainedFace;

        protected double _nearPointTolerance => TriangulationParameters.Tolerance;

        /// <summary>
        /// Called with the existing and the new constraint when an edge is constrained a second time
        /// from another input. TriangulationParameters.ConstrainedEdgeMode picks which index stays.
        /// </summary>
        public Action<ConstrainedEdge, ConstrainedEdge> OnEdgeOverConstrained { get; set; }

        /// <summary>
        /// The first perimeter is the outer ring; further ones are islands (even-odd rule).
        /// </summary>
        public void AddPerimeter(Polygon perimeter)
        {
            if (perimeter != null && perimeter.Count > 2) _polygons.Add(perimeter);
        }

        public void AddPerimeter(ComplexPolygon polygon)
        {
            foreach (var ring in polygon.Rings) AddPerimeter(ring);
        }

        /// <summary>
        /// The breakline's constraint index is its position in the order of adding, empty lines
        /// included.
        /// </summary>
        public void AddBreakline(Polyline breakline)
        {
            _delaunayBreaklines.Add(breakline);
        }

        public void AddBreaklines(IEnumerable<Polyline> breaklines)
        {
            foreach (var line in breaklines) AddBreakline(line);
        }

        public bool HasInputs()
        {
            return _polygons.Count > 0 ||
                   _delaunayBreaklines.Any(bl => bl != null && bl.Count > 0) ||
                   (_delaunayPoints != null && _delaunayPoints.Count > 0);
        }

        /// <summary>
        /// Triangulates the perimeters, breaklines and points added so far.
        /// </summary>
        public Tin ComputeTIN(ProgressReporter reporter = null)
        {
            if (!HasInputs())
                throw new ArgumentException("DelaunayTINFactory: add a perimeter, a breakline or mass points first.");
            reporter ??= ProgressReporter.None();

            var lines = _polygons.Cast<PointCollection>().Concat(_delaunayBreaklines.Where(bl => bl != null)).ToList();
            if (_delaunayPoints != null && _delaunayPoints.Count > 0) lines.Add(_delaunayPoints);

            bool hasM = lines.Any(l => l.HasM);
            bool hasZ = hasM || lines.Any(l => l.HasZ);
            _tin = new Tin();
            if (hasZ) _tin.TrackZ();
            if (hasM) _tin.TrackM();
            _perimeter = null;
            _perimConstraints.Clear();
            _blineConstraints.Clear();

            Extent n = Extent.NullExtent;
            foreach (var l in lines)
                if (l.Count > 0) n = Extent.Union(n, l.ComputeExtent());
            double tol = TriangulationParameters.Tolerance * 10;
            n = n.EnforceMinDimensions(tol, tol).EnforceMinDXDYRatio(0.125);
            if (TriangulationParameters.EnforcedMBR != null)
                n = n.Union(TriangulationParameters.EnforcedMBR.Value);
            _normalizedOffset = TriangulationParameters.NormalizedOffset ?? ComputeOffset(n);

            AddOctagonPointsAndTriangles(n);
            foreach (var poly in _polygons) DelaunayInsertPoints(poly, true, null);
            foreach (var bl in _delaunayBreaklines) DelaunayInsertPoints(bl, true, null);
            MassPointInsertionStartingIndex = _tin.PointCount;
            DelaunayInsertPoints(_delaunayPoints, true, reporter.WithProgressModifier(0, 0.8f));
            if (reporter.CancelRequested) return null;

            // Back in input coordinates before the constraints, so crossing points and the
            // perimeter test work on the input's own coordinates.
            _tin.Translate(_normalizedOffset.Negate());

            int t = 0;
            for (int i = 0; i < _polygons.Count; i++) EnforceInputEdges(_polygons[i], true, i, ref t);
            for (int i = 0; i < _delaunayBreaklines.Count; i++)
                if (_delaunayBreaklines[i] != null) EnforceInputEdges(_delaunayBreaklines[i], false, i, ref t);
            reporter.ReportProgress(90);

            FlagDeletedTriangles();
            ApplyConstraintFlags();

            if (KeepDeletedTriangles == false)
            {
                _tin.RemoveDeletedTriangles();
                MassPointInsertionStartingIndex = 0;
            }
            reporter.ReportProgress(100);
            return _tin;
        }

        void EnforceInputEdges(PointCollection line, bool isPerimeter, int enforceIdx, ref int t)
        {
            int count = line.Count;
            if (count < 2) return;
            // A polygon closes back to its first point when its last point does not repeat it.
            bool close = isPerimeter && !line[0].Equals(line[count - 1]);
            int first = NearestTinPoint(line[0], ref t), prev = first;
            for (int i = 1; i <= count; i++)
            {
                if (i == count && !close) break;
                int p = i == count ? first : NearestTinPoint(line[i], ref t);
                if (p != prev) EnforceEdgeSegmentRetriangulate(prev, p, isPerimeter, enforceIdx, ref t);
                prev = p;
            }
        }

        int NearestTinPoint(Point pt, ref int t)
        {
            _tin.FindTriangleAndNearestPointIndex(pt, ref t, out int p);
            return p;
        }

        void ApplyConstraintFlags()
        {
            int t = 0;
            foreach (var (a, b) in _perimConstraints.Keys)
            {
                var ed = _tin.FindEdge(a, b, ref t, throwOnNotFound: false);
                if (!ed.IsNull()) _tin.SetEdgeFlags(ed, true, null);
            }
            foreach (var (a, b) in _blineConstraints.Keys)
            {
                var ed = _tin.FindEdge(a, b, ref t, throwOnNotFound: false);
                if (!ed.IsNull()) _tin.SetEdgeFlags(ed, null, true);
            }
        }

        #region constraint tables

        static (int, int) EdgeKey(int pA, int pB) => pA < pB ? (pA, pB) : (pB, pA);

        public bool IsConstrained(int pA, int pB)
        {
            var key = EdgeKey(pA, pB);
            return _perimConstraints.ContainsKey(key) || _blineConstraints.ContainsKey(key);
        }

        /// <summary>
        /// Perimeter constraints are looked up first. enforcedFromIdx is the index of the input the
        /// constraint came from (-1 when none).
        /// </summary>
        public bool IsConstrained(int pA, int pB, out bool isPerimeter, out int enforcedFromIdx)
        {
            var key = EdgeKey(pA, pB);
            isPerimeter = _perimConstraints.TryGetValue(key, out enforcedFromIdx);
            if (isPerimeter) return true;
            if (_blineConstraints.TryGetValue(key, out enforcedFromIdx)) return true;
            enforcedFromIdx = -1;
            return false;
        }

        /// <summary>
        /// One TIN edge of the breakline (or, failing that, perimeter) with the given index, as
        /// (from, to) in the direction of the input line, or reversed with invert. shortest picks
        /// the shortest such edge, else the longest.
        /// </summary>
        public bool FindConstrainedEdge(int enforcedFromIdx, bool invert, bool shortest, out (int, int) edge)
        {
            edge = (-1, -1);
            bool isPerimeter = false;
            if (!FindConstrainedEdge(_blineConstraints, enforcedFromIdx, shortest, ref edge))
            {
                if (!FindConstrainedEdge(_perimConstraints, enforcedFromIdx, shortest, ref edge)) return false;
                isPerimeter = true;
            }

            PointCollection line = null;
            if (isPerimeter && enforcedFromIdx >= 0 && enforcedFromIdx < _polygons.Count) line = _polygons[enforcedFromIdx];
            else if (!isPerimeter && enforcedFromIdx >= 0 && enforcedFromIdx < _delaunayBreaklines.Count) line = _delaunayBreaklines[enforcedFromIdx];

            if (line != null && line.Count > 1 && !FollowsLine(line, isPerimeter, edge.Item1, edge.Item2))
                edge = (edge.Item2, edge.Item1);
            if (invert) edge = (edge.Item2, edge.Item1);
            return true;
        }

        bool FindConstrainedEdge(Dictionary<(int, int), int> table, int idx, bool shortest, ref (int, int) edge)
        {
            double best = double.NaN;
            foreach (var kv in table)
            {
                if (kv.Value != idx) continue;
                double len = _tin.Points[kv.Key.Item1].DistanceSquaredTo(_tin.Points[kv.Key.Item2]);
                if (double.IsNaN(best) || (shortest ? len < best : len > best))
                {
                    best = len;
                    edge = kv.Key;
                }
            }
            return !double.IsNaN(best);
        }

        /// <summary>
        /// True when a→b runs the same way as the input segment nearest its midpoint.
        /// </summary>
        bool FollowsLine(PointCollection line, bool closed, int a, int b)
        {
            Point pa = _tin.Points[a], pb = _tin.Points[b];
            var mid = new Point((pa.X + pb.X) / 2, (pa.Y + pb.Y) / 2);
            int segCount = closed ? line.Count : line.Count - 1;
            double bestDist = double.MaxValue, dot = 1;
            for (int i = 0; i < segCount; i++)
            {
                var s = new Segment(line[i], line[(i + 1) % line.Count]);
                double d = s.DistanceToPointSquared(mid.X, mid.Y, out _);
                if (d < bestDist)
                {
                    bestDist = d;
                    dot = s.DeltaX * (pb.X - pa.X) + s.DeltaY * (pb.Y - pa.Y);
                }
            }
            return dot >= 0;
        }

        void SetConstraint(int pA, int pB, bool isPerimeter, int enforceIdx, int t)
        {
            var key = EdgeKey(pA, pB);
            var table = isPerimeter ? _perimConstraints : _blineConstraints;
            if (IsConstrained(pA, pB, out bool wasPerimeter, out int oldIdx))
            {
                if (wasPerimeter == isPerimeter && oldIdx == enforceIdx) return;
                OnEdgeOverConstrained?.Invoke(new ConstrainedEdge(pA, pB, t, wasPerimeter, oldIdx),
                                              new ConstrainedEdge(pA, pB, t, isPerimeter, enforceIdx));
                if (table.ContainsKey(key) &&
                    TriangulationParameters.ConstrainedEdgeMode == ConstrainedEdgeMode.UseFirstConstraining)
                    return;
            }
            table[key] = enforceIdx;
        }

        #endregion

        #region constraint enforcement

        public void EnforceEdgeSegmentRetriangulate(int pA, int pB, bool isPerimeter, int enforcedFromIdx, TinEditLog log = null)
        {
            int t = -1;
            EnforceEdgeSegmentRetriangulate(pA, pB, isPerimeter, enforcedFromIdx, ref t, log);
        }

        /// <summary>
        /// Makes pA–pB a chain of constrained TIN edges. t is a triangle hint and returns a triangle
        /// at pA.
        /// </summary>
        public void EnforceEdgeSegmentRetriangulate(int pA, int pB, bool isPerimeter, int enforcedFromIdx, ref int t, TinEditLog log = null)
        {
            if (pA == pB) return;
            t = TriangleWithCorner(pA, t);
            if (t < 0) throw new ArgumentException($"Point {pA} is in no triangle.");
            EnforceEdgeSegmentRetriangulateInternal(pA, pB, t, isPerimeter, enforcedFromIdx, log);
        }

        protected virtual void EnforceEdgeSegmentRetriangulateInternal(int pA, int pB, int t, bool isPerimeter, int enforceIdx, TinEditLog log = null)
        {
            EnforceEdgeSegmentRetriangulateInternal<NativePredicates>(pA, pB, t, isPerimeter, enforceIdx, log);
        }

        protected void EnforceEdgeSegmentRetriangulateInternal<Tpred>(int pA, int pB, int t, bool isPerimeter, int enforceIdx, TinEditLog log = null)
            where Tpred : struct, IPredicates
        {
            int guard = 4 * _tin.TriangleCount + 16;
            while (pA != pB)
            {
                if (--guard < 0) throw new InvalidOperationException($"Constraint {pA}-{pB} could not be enforced.");
                t = TriangleWithCorner(pA, t);
                var ed = _tin.FindEdge(pA, pB, ref t, throwOnNotFound: false);
                if (!ed.IsNull())
                {
                    SetConstraint(pA, pB, isPerimeter, enforceIdx, t);
                    return;
                }

                Point a = _tin.Points[pA], b = _tin.Points[pB];
                int next = FindFanExit<Tpred>(pA, a, b, ref t, out int e012);
                if (next < 0)
                {
                    next = WalkAndRetriangulate<Tpred>(pA, pB, t, e012, log);
                    if (next < 0)
                    {
                        SetConstraint(pA, pB, isPerimeter, enforceIdx, t);
                        return;
                    }
                }
                // next is a TIN point on pA–pB: pA–next first, then on from next.
                if (next != pB) EnforceEdgeSegmentRetriangulateInternal<Tpred>(pA, next, t, isPerimeter, enforceIdx, log);
                else SetConstraint(pA, pB, isPerimeter, enforceIdx, t);
                pA = next;
            }
        }

        bool OnSegment(Point a, Point b, Point v)
        {
            var s = new Segment(a, b);
            double d = s.DistanceToPointSquared(v.X, v.Y, out var pos);
            return pos == RelativePosition.BetweenAandB && d <= _nearPointTolerance * _nearPointTolerance;
        }

        /// <summary>
        /// Turns around pA. Returns a point of the fan lying on a→b, or -1 with t and e012 naming the
        /// edge opposite pA that the segment crosses.
        /// </summary>
        int FindFanExit<Tpred>(int pA, Point a, Point b, ref int t, out int e012) where Tpred : struct, IPredicates
        {
            var fan = _tin.TrianglesAroundPointCCW(pA, t);
            foreach (int ft in fan)
            {
                var td = _tin.TriangleDefinition[ft];
                int i = td.Point012ByGlobalIdx(pA);
                int x = td.Point((i + 1) % 3), y = td.Point((i + 2) % 3);
                if (OnSegment(a, b, _tin.Points[x])) { t = ft; e012 = -1; return x; }
                if (OnSegment(a, b, _tin.Points[y])) { t = ft; e012 = -1; return y; }
            }
            foreach (int ft in fan)
            {
                var td = _tin.TriangleDefinition[ft];
                int i = td.Point012ByGlobalIdx(pA);
                int x = td.Point((i + 1) % 3), y = td.Point((i + 2) % 3);
                if (Tpred.CounterClockwise(a, b, _tin.Points[x]) < 0 && Tpred.CounterClockwise(a, b, _tin.Points[y]) > 0)
                {
                    t = ft;
                    e012 = (i + 1) % 3;
                    return -1;
                }
            }
            throw new InvalidOperationException($"No triangle around point {pA} faces the constraint.");
        }

        /// <summary>
        /// Walks from pA across edge e012 of t toward pB. Returns -1 once the crossed triangles are
        /// replaced and pA–pB is an edge, else a point on pA–pB to go through first: a vertex met on
        /// the segment or the point that splits a crossed edge.
        /// </summary>
        int WalkAndRetriangulate<Tpred>(int pA, int pB, int t, int e012, TinEditLog log) where Tpred : struct, IPredicates
        {
            Point a = _tin.Points[pA], b = _tin.Points[pB];
            var removed = new List<int> { t };
            var left = new List<int>();
            var right = new List<int>();
            int tc = t, ec = e012;
            _tin.TriangleDefinition[t].EdgePoints(e012, out int r0, out int l0);
            right.Add(r0);
            left.Add(l0);

            while (true)
            {
                _tin.TriangleDefinition[tc].EdgePoints(ec, out int u, out int w);
                if (!_retriangulateConstrainedFace || IsConstrained(u, w))
                    return SplitEdgeOnSegment(tc, ec, pA, pB, log);

                int tn = _tin.TriangleDefinition[tc].AdjacentTriangleIdx(ec);
                if (tn < 0) throw new InvalidOperationException($"Constraint {pA}-{pB} leaves the triangulation.");
                removed.Add(tn);
                var tnd = _tin.TriangleDefinition[tn];
                int v = tnd.ThirdPoint(u, w);
                if (v == pB) break;
                if (OnSegment(a, b, _tin.Points[v])) return v;

                if (Tpred.CounterClockwise(a, b, _tin.Points[v]) > 0)
                {
                    left.Add(v);
                    ec = tnd.GetEdge012(u, v);
                }
                else
                {
                    right.Add(v);
                    ec = tnd.GetEdge012(v, w);
                }
                tc = tn;
            }

            bool deleted = _tin.TriangleDefinition[t].IsDeleted;
            var added = new List<(int, int, int, bool)>();
            TriangulatePseudoPolygon<Tpred>(left, 0, left.Count, pA, pB, deleted, added);
            right.Reverse();
            TriangulatePseudoPolygon<Tpred>(right, 0, right.Count, pB, pA, deleted, added);
            ReplaceTriangles(removed, added, log);
            return -1;
        }

        /// <summary>
        /// Delaunay triangulation of the polygon a, chain[from..to), b closed by b→a, with the chain
        /// left of a→b. Each triangle takes the chain point whose circle through a and b holds no
        /// other chain point.
        /// </summary>
        void TriangulatePseudoPolygon<Tpred>(List<int> chain, int from, int to, int a, int b, bool deleted, List<(int, int, int, bool)> added)
            where Tpred : struct, IPredicates
        {
            if (from >= to) return;
            Point pa = _tin.Points[a], pb = _tin.Points[b];
            int c = from;
            for (int i = from + 1; i < to; i++)
                if (Tpred.InCircle(pa, pb, _tin.Points[chain[c]], _tin.Points[chain[i]]) > 0) c = i;
            added.Add((a, b, chain[c], deleted));
            TriangulatePseudoPolygon<Tpred>(chain, from, c, a, chain[c], deleted, added);
            TriangulatePseudoPolygon<Tpred>(chain, c + 1, to, chain[c], b, deleted, added);
        }

        /// <summary>
        /// Splits edge e012 of t where pA–pB crosses it, or returns the end of that edge when the
        /// crossing is within tolerance of it. A constraint on the split edge carries over to both
        /// halves.
        /// </summary>
        int SplitEdgeOnSegment(int t, int e012, int pA, int pB, TinEditLog log)
        {
            var td = _tin.TriangleDefinition[t];
            td.EdgePoints(e012, out int u, out int w);
            Point a = _tin.Points[pA], b = _tin.Points[pB], pu = _tin.Points[u], pw = _tin.Points[w];

            double dx = b.X - a.X, dy = b.Y - a.Y, ex = pw.X - pu.X, ey = pw.Y - pu.Y;
            double frac = ((pu.X - a.X) * ey - (pu.Y - a.Y) * ex) / (dx * ey - dy * ex);
            var x = new Point(a.X + frac * dx, a.Y + frac * dy);
            if (x.DistanceTo(pu) <= _nearPointTolerance) return u;
            if (x.DistanceTo(pw) <= _nearPointTolerance) return w;

            int px = _tin.PointCount;
            if (_tin.HasZ && _tin.HasM)
                _tin.Add(new Point4D(x, Lerp(_tin.Z[pA], _tin.Z[pB], frac), Lerp(_tin.M[pA], _tin.M[pB], frac)));
            else if (_tin.HasZ)
                _tin.Add(new Point3D(x.X, x.Y, Lerp(_tin.Z[pA], _tin.Z[pB], frac)));
            else
                _tin.Add(x);

            var removed = new List<int> { t };
            var added = new List<(int, int, int, bool)>();
            for (int k = 0; k < 3; k++)
                if (k != e012)
                {
                    td.EdgePoints(k, out int p, out int q);
                    added.Add((p, q, px, td.IsDeleted));
                }
            int tn = td.AdjacentTriangleIdx(e012);
            if (tn >= 0)
            {
                removed.Add(tn);
                var nd = _tin.TriangleDefinition[tn];
                int en = nd.GetEdge012(u, w);
                for (int k = 0; k < 3; k++)
                    if (k != en)
                    {
                        nd.EdgePoints(k, out int p, out int q);
                        added.Add((p, q, px, nd.IsDeleted));
                    }
            }
            ReplaceTriangles(removed, added, log);

            var key = EdgeKey(u, w);
            foreach (var table in new[] { _perimConstraints, _blineConstraints })
                if (table.Remove(key, out int idx))
                {
                    table[EdgeKey(u, px)] = idx;
                    table[EdgeKey(px, w)] = idx;
                }
            return px;
        }

        static double Lerp(double v0, double v1, double f) => v0 + f * (v1 - v0);

        /// <summary>
        /// Replaces the removed triangles by the added ones (counter-clockwise point triples with a
        /// deleted flag), reusing the removed slots, and links them to each other and to the
        /// triangles around the hole.
        /// </summary>
        protected List<int> ReplaceTriangles(IList<int> removed, IList<(int p0, int p1, int p2, bool deleted)> added, TinEditLog log = null)
        {
            var removedSet = new HashSet<int>(removed);
            var outside = new Dictionary<(int, int), int>();
            foreach (int r in removed)
            {
                var td = _tin.TriangleDefinition[r];
                log?.LogDeleteTriangle(td);
                for (int e = 0; e < 3; e++)
                {
                    td.EdgePoints(e, out int p, out int q);
                    int at = td.AdjacentTriangleIdx(e);
                    if (at < 0 || !removedSet.Contains(at)) outside[(p, q)] = at;
                    else if (p < q) log?.LogDeleteEdge(p, q);
                }
                MarkDeleted(r);
            }
            for (int i = removed.Count - 1; i >= 0; i--) _deletedTrianglesStack.Push(removed[i]);

            var newTris = new List<int>(added.Count);
            var inner = new Dictionary<(int, int), int>();
            foreach (var (p0, p1, p2, _) in added)
            {
                int nt = AddTriangle(p0, p1, p2, -1, -1, -1);
                newTris.Add(nt);
                inner[(p0, p1)] = nt;
                inner[(p1, p2)] = nt;
                inner[(p2, p0)] = nt;
            }

            for (int i = 0; i < newTris.Count; i++)
            {
                int nt = newTris[i];
                var td = _tin.TriangleDefinition[nt];
                for (int e = 0; e < 3; e++)
                {
                    td.EdgePoints(e, out int p, out int q);
                    int at;
                    if (inner.TryGetValue((q, p), out int n))
                    {
                        at = n;
                        if (p < q) log?.LogAddEdge(p, q);
                    }
                    else if (outside.TryGetValue((p, q), out at))
                    {
                        if (at >= 0)
                        {
                            var od = _tin.TriangleDefinition[at];
                            od.SetAdjacentTriangle(p, q, nt);
                            _tin.TriangleDefinition[at] = od;
                        }
                    }
                    else throw new InvalidOperationException("Retriangulated hole does not close.");

                    if (e == 0) td.at0 = at;
                    else if (e == 1) td.at1 = at;
                    else td.at2 = at;
                }
                if (added[i].deleted) td.MarkDeleted();
                _tin.TriangleDefinition[nt] = td;
                log?.LogAddTriangle(td);
            }
            return newTris;
        }

        protected int TriangleWithCorner(int p, int hint)
        {
            int t = hint;
            if (t >= 0 && t < _tin.TriangleCount && _tin.TriangleDefinition[t].Point012ByGlobalIdx(p) >= 0) return t;
            if (t < 0 || t >= _tin.TriangleCount) t = 0;
            _tin.FindTriangleAndNearestPointIndex(_tin.Points[p], ref t, out _);
            if (t >= 0 && _tin.TriangleDefinition[t].Point012ByGlobalIdx(p) >= 0) return t;
            for (int i = 0; i < _tin.TriangleCount; i++)
                if (_tin.TriangleDefinition[i].Point012ByGlobalIdx(p) >= 0) return i;
            return -1;
        }

        /// <summary>
        /// Circumcircle test with the predicate type; a missing or deleted triangle is never taken.
        /// </summary>
        protected bool IsTriangleInsideInsertionHole<Tpred>(int at, Point point) where Tpred : struct, IPredicates
        {
            if (at == -1) return false;
            var def = _tin.TriangleDefinition[at];
            if (def.IsDeleted) return false;
            return Tpred.InCircle(_tin.Points[def.p0], _tin.Points[def.p1], _tin.Points[def.p2], point) > 0;
        }

        #endregion

        #region deleted triangles

        /// <summary>
        /// Flags the triangles outside the perimeters deleted; with no perimeter, the super
        /// triangles.
        /// </summary>
        protected virtual void FlagDeletedTriangles()
        {
            if (_polygons.Count == 0)
            {
                FlagDeletedTriangles_SimpleRing();
                return;
            }
            bool[] inside = ComputeInsideTriangles();
            for (int i = 0; i < inside.Length; i++)
                if (!inside[i]) MarkDeleted(i);
        }

        /// <summary>
        /// No perimeter: the hull of the inputs is the ring, so only the super triangles go.
        /// </summary>
        protected void FlagDeletedTriangles_SimpleRing()
        {
            if (MarkSuperTrianglesDeletedIfNoPerimeter)
                for (int i = 0; i < _tin.TriangleCount; i++)
                    if (IsSuperTriangle(i)) MarkDeleted(i);
            if (EnforceFakePerimeterIfNoneProvided)
                Tin.EstablishPerimeterFlags(_tin.TriangleDefinition, SUPER_POINT_COUNT);
        }

        /// <summary>
        /// Groups the triangles into areas bounded by perimeter constraints. An area is inside when
        /// it touches no super point and a point of it lies in an odd number of perimeters.
        /// </summary>
        protected bool[] ComputeInsideTriangles()
        {
            int count = _tin.TriangleCount;
            var inside = new bool[count];
            var seen = new bool[count];
            var ff = GetFloodfiller(_tin, null);
            for (int s = 0; s < count; s++)
            {
                if (seen[s]) continue;
                var area = ff.Start(new[] { s }, true);
                bool isInside = false;
                if (!area.Any(IsSuperTriangle))
                {
                    var c = _tin.Triangles[s].Centroid();
                    isInside = _polygons.Count(pg => pg.Contains(c)) % 2 == 1;
                }
                foreach (int t in area)
                {
                    seen[t] = true;
                    inside[t] = isInside;
                }
            }
            return inside;
        }

        /// <summary>
        /// Every perimeter-constrained edge, turned so that its B triangle is the inside one
        /// (insideOnB) or the outside one.
        /// </summary>
        protected HashSet<EdgeDefinition> GetPerimeterEdges(out bool[] inside, bool insideOnB)
        {
            inside = ComputeInsideTriangles();
            var edges = new HashSet<EdgeDefinition>();
            int t = 0;
            foreach (var (a, b) in _perimConstraints.Keys)
            {
                var ed = _tin.FindEdge(a, b, ref t, throwOnNotFound: false);
                if (ed.IsNull()) continue;
                bool aIn = ed.ATriangleIndex >= 0 && inside[ed.ATriangleIndex];
                bool bIn = ed.BTriangleIndex >= 0 && inside[ed.BTriangleIndex];
                if (aIn != bIn && aIn == insideOnB) ed = ed.Flip();
                if (ed.BTriangleIndex >= 0) edges.Add(ed);
            }
            return edges;
        }

        /// <summary>
        /// Flood fill over neighbouring triangles that crosses none of the given edges (all
        /// perimeter constraints when null).
        /// </summary>
        protected FloodFillHelper GetFloodfiller(Tin tin, HashSet<EdgeDefinition> barrier)
        {
            HashSet<(int, int)> keys = barrier == null
                ? new HashSet<(int, int)>(_perimConstraints.Keys)
                : new HashSet<(int, int)>(barrier.Select(e => EdgeKey(e.APointIndex, e.BPointIndex)));
            return new TinFloodFillHelper(tin, (tFrom, tTo) =>
            {
                if (tTo < 0) return false;
                var td = tin.TriangleDefinition[tFrom];
                td.EdgePoints(td.GetEdge012(tTo), out int p0, out int p1);
                return !keys.Contains(EdgeKey(p0, p1));
            });
        }

        #endregion
    }
}
