/*
 * Extends the Delaunay TIN factory with in-place editing of an existing triangulation: point
 * insertion with local retriangulation, constraining and releasing edges by flips, size-driven
 * interior refinement, region labelling by flood fill, and checks. DynInsertPoint locates a
 * triangle, then DelaunayRetriangulateInternal deletes the connected triangles that the
 * inside-hole test accepts, never crossing a constrained edge, and
 * MakeInsertionHoleFromDeletedTrianglesAndFill fans new triangles from the hole boundary to the
 * new point. The two dyn lists are cleared by each insert and read afterwards, as AddInteriorFill
 * does to requeue affected triangles. Triangle indices passed by ref are search start hints and
 * come back as the triangle found.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.Json.Serialization;
using System.Text.Json;

using Geospatial.GeometricShapes;
using Geospatial.Helpers;
using Geospatial.Vectors.MeshTopology;

using Microsoft.Extensions.Logging;

using Utility.Memory;
using Utility.Threading;
namespace Geospatial.Vectors;

public partial class DynamicTINFactory<Tpred> : DelaunayTinFactory where Tpred : struct, IPredicates
{
    /// <summary>
    /// Indices of triangles deleted by the most recent DynInsertPoint; cleared at the start of each
    /// insert.
    /// </summary>
    public List<int> dynDeletedTriangles;
    /// <summary>
    /// Indices touched by the most recent insert: every deleted index plus each triangle index
    /// appended past the count taken before the fill.
    /// </summary>
    public List<int> dynCreatedTriangles;



    /// <summary>
    /// Zeroes the parameters' normalized offset and enables retriangulation of constrained faces
    /// before the two per-insert lists are created.
    /// </summary>
    public DynamicTINFactory(TriangulationParameters? tparams = null) : base(tparams)
    {
        TriangulationParameters.NormalizedOffset = new Vector(0, 0);

        _retriangulateConstrainedFace = true;

        dynDeletedTriangles = new();
        dynCreatedTriangles = new();
    }

    /// <summary>
    /// Makes deep copy of the TIN, includeing its constraints
    /// </summary>
    /// <returns></returns>
    public DynamicTINFactory<Tpred> Clone()
    {
        // The constraint dictionaries get new instances, so adding or removing constraints on the
        // clone leaves this factory's sets as they were; the mesh goes through Tin.Clone.
        var output = new DynamicTINFactory<Tpred>(TriangulationParameters);
        output._polygons.AddRange(_polygons);
        output._delaunayBreaklines.AddRange(_delaunayBreaklines);
        output._delaunayPoints.AddRange(_delaunayPoints);
        output._perimConstraints = new Dictionary<(int, int), int>(_perimConstraints);
        output._blineConstraints = new Dictionary<(int, int), int>(_blineConstraints);

        output._tin = _tin.Clone();

        return output;
    }

    /// <summary>
    /// Turns local face index at012 into its two endpoint indices and reports whether that pair is
    /// a perimeter or breakline constraint.
    /// </summary>
    public bool TriFaceIsConstrained(int t, int at012)
    {
        Tin.TriangleDefinition[t].EdgePoints(at012, out int j, out int k);
        return IsConstrained(j, k);
    }

    /// <summary>
    /// Yields every perimeter constraint key, then every breakline key, as stored in the two
    /// dictionaries.
    /// </summary>
    public IEnumerable<(int a, int b)> ConstrainedEdges()
    {
        foreach (var e in _perimConstraints.Keys)
        {
            yield return e;
        }
        foreach (var e in _blineConstraints.Keys)
        {
            yield return e;
        }
    }


    /// <summary>
    /// Adds every TIN point as a node before deleting super points, so each TIN point still takes
    /// one node call, and cell definitions below pass TIN point indices unchanged. A cancel request
    /// returns at once and leaves the mesh partly filled.
    /// </summary>
    public void CopyToDynMesh(DynamicMesh mesh, bool copyDeleted = false, Utility.Progress.ProgressReporter reporter = null)
    {
        for (int i = 0; i < _tin.Count; i++)
        {
            if (reporter?.CancelRequested == true) return;
            int iNew = mesh.AddNode(_tin[i]);
            if (copyDeleted == false && IsSuperPoint(i))
            {
                mesh.DeleteNode(iNew);
            }
        }

        for (int i = 0; i < _tin.TriangleDefinition.Count; i++)
        {
            if (reporter?.CancelRequested == true) return;
            var tri = _tin.TriangleDefinition[i];
            if (copyDeleted || tri.IsDeleted == false)
            {
                int iTri = mesh.AddCell();
                mesh.SetCellNodes(iTri,
                    new List<int> { tri.p0, tri.p1, tri.p2 },
                    ElementMode.CREATE_OR_EXISTING);
            }
        }

        if (!copyDeleted)
        {
            // Removes nodes no kept cell uses, such as points referenced only by triangles skipped
            // as deleted.
            mesh.DeleteNakedNodes();
        }
    }


    /// <summary>
    /// Returns false with p set to an existing point when the located triangle has a corner within
    /// _nearPointTolerance of pt; otherwise inserts and returns true with p as the new point's
    /// index and t as the search hint.
    /// </summary>
    public bool DynInsertPoint(Point pt, ref int t, bool translatePoint, out int p)
    {
        dynDeletedTriangles.Clear();
        dynCreatedTriangles.Clear();

        if (translatePoint)
        {
            // Moves the caller's point into the TIN's offset coordinate frame before searching.
            pt = pt.Translate(_normalizedOffset);
        }

        _tin.FindTriangleCheckNearbyCorners(pt, _nearPointTolerance, ref t, out p);
        if (p >= 0)
        {
            return false;
        }

        p = DelaunayInsert(t, pt);

        return true;
    }

    /// <summary>
    /// Appends the point, then retriangulates around triIdx and records the changed triangles;
    /// returns the new point's index, which is the last one.
    /// </summary>
    private int DelaunayInsert(int triIdx, Point pt)
    {
        _tin.Add(pt);

        // Taking the count before filling lets the loop below find every appended triangle: with
        // 10 triangles and a fill that appends 2, indices 10 and 11 are added after the deleted
        // ones.
        int triIdxNew = _tin.Triangles.Count;
        DelaunayRetriangulateInternal(pt, triIdx);
        dynCreatedTriangles.AddRange(dynDeletedTriangles);
        for (int i = triIdxNew; i < _tin.Triangles.Count; i++)
        {
            dynCreatedTriangles.Add(i);
        }

        return _tin.PointCount - 1;
    }

    /// <summary>
    /// Depth-first walk from the containing triangle: each popped triangle is pushed onto
    /// _deletedTrianglesStack, recorded in dynDeletedTriangles and marked deleted, and a neighbour
    /// is pushed only across an unconstrained face and when the inside-hole test accepts it, so
    /// constrained edges always bound the hole.
    /// </summary>
    private void DelaunayRetriangulateInternal(Point pt, int triIdx)
    {
        Stack<int> stack = new Stack<int>();
        stack.Push(triIdx);

        while (stack.Count > 0)
        {
            triIdx = stack.Pop();

            _deletedTrianglesStack.Push(triIdx);
            dynDeletedTriangles.Add(triIdx);
            MarkDeleted(triIdx);

            Debug.Assert(_tin.TriangleDefinition.Count > triIdx, "Triangle index within bounds");
            TriangleDefinition tri = _tin.TriangleDefinition[triIdx];

            for (int i = 0; i < 3; i++)
            {
                int adjacentTriIdx = tri.AdjacentTriangleIdx(i);
                tri.EdgePoints(i, out int pa, out int pb);

                if (!IsConstrained(pa, pb) && IsTriangleInsideInsertionHole<Tpred>(adjacentTriIdx, pt))
                {
                    stack.Push(adjacentTriIdx);
                }
            }
        }

        // _tin.Count - 1 is the point DelaunayInsert just added, which becomes the apex of every
        // fill triangle.
        MakeInsertionHoleFromDeletedTrianglesAndFill(_tin.Count - 1);

        return;
    }

    private List<InsertionHoleEdge> MakeInsertionHoleFromDeletedTrianglesAndFill(int p)
    {
        // A face of a deleted triangle is on the hole boundary when it has no neighbour (-1) or
        // its neighbour is not in the deleted set; each boundary edge keeps the deleted triangle's
        // winding and remembers that outside neighbour.
        var listPolyEdges = new List<InsertionHoleEdge>();
        foreach (var tri in _deletedTrianglesStack)
        {   // alg from cgal: http://doc.cgal.org/latest/Triangulation_2/classCGAL_1_1Triangulation__2.html#a89cea6b1f4bfa21553e3b053e6253422
            TriangleDefinition t = _tin.TriangleDefinition[tri];
            if (t.at0 == -1 || !_deletedTrianglesStack.Contains(t.at0))
            {
                listPolyEdges.Add(new InsertionHoleEdge(t.p0, t.p1, t.at0, -1));
            }
            if (t.at1 == -1 || !_deletedTrianglesStack.Contains(t.at1))
            {
                listPolyEdges.Add(new InsertionHoleEdge(t.p1, t.p2, t.at1, -1));
            }
            if (t.at2 == -1 || !_deletedTrianglesStack.Contains(t.at2))
            {
                listPolyEdges.Add(new InsertionHoleEdge(t.p2, t.p0, t.at2, -1));
            }
        }

        // fill hole
        var mapPointTriangles = new Dictionary<int, InsertionHolePointTriangles>();
        // Each boundary edge (p0, p1) becomes triangle (p0, p1, p) whose first face is linked to
        // the outside neighbour.
        for (int i = 0; i < listPolyEdges.Count; i++)
        {
            var edge = listPolyEdges[i];
            int triIns = AddTriangle(edge.p0, edge.p1, p, edge.OutsideTriangle);

            edge.InsideTriangle = triIns;
            listPolyEdges[i] = edge;

            // mapPointTriangles records, for each boundary vertex, the new triangle where it is
            // the edge's first point (RightTriangle) and where it is the second (LeftTriangle); a
            // missing entry starts from the struct default and is then added.
            bool saveleft = mapPointTriangles.TryGetValue(edge.p0, out var ptl);
            bool saveright = mapPointTriangles.TryGetValue(edge.p1, out var ptr);

            ptl.RightTriangle = triIns;
            ptr.LeftTriangle = triIns;

            if (saveleft) mapPointTriangles[edge.p0] = ptl;
            else mapPointTriangles.Add(edge.p0, ptl);

            if (saveright) mapPointTriangles[edge.p1] = ptr;
            else mapPointTriangles.Add(edge.p1, ptr);

            if (edge.OutsideTriangle >= 0)
            {
                // since inside == new tri, so only care about outside, the 0,1 edge
                TriangleDefinition t = _tin.TriangleDefinition[edge.OutsideTriangle];
                // Across the neighbour the shared edge runs the other way, from edge.p1 to
                // edge.p0, so the neighbour's face that starts at edge.p1 is the one pointed at
                // the new triangle.
                if (t.p0 == edge.p1)
                {
                    t.at0 = triIns;
                }
                else if (t.p1 == edge.p1)
                {
                    t.at1 = triIns;
                }
                else if (t.p2 == edge.p1)
                {
                    t.at2 = triIns;
                }
                _tin.TriangleDefinition[edge.OutsideTriangle] = t;
            }
        }

        // Needs all fill triangles made first, hence a second pass: face p1 to p joins the
        // triangle whose first point is p1, and face p to p0 the triangle whose second point is
        // p0. For boundary (a,b),(b,c),(c,a), triangle (a,b,p) gets at1 = (b,c,p) and at2 =
        // (c,a,p).
        foreach (var listPolyEdge in listPolyEdges)
        {
            TriangleDefinition t = _tin.TriangleDefinition[listPolyEdge.InsideTriangle];
            t.at1 = mapPointTriangles[listPolyEdge.p1].RightTriangle;
            t.at2 = mapPointTriangles[listPolyEdge.p0].LeftTriangle;
            _tin.TriangleDefinition[listPolyEdge.InsideTriangle] = t;
        }

        return listPolyEdges;
    }

    protected override void EnforceEdgeSegmentRetriangulateInternal(int pA, int pB, int t, bool isPerimeter, int enforceIdx, TinEditLog log = null)
    {
        // Forwards to the generic base routine using this factory's Tpred predicates.
        EnforceEdgeSegmentRetriangulateInternal<Tpred>(pA, pB, t, isPerimeter, enforceIdx, log);
    }

    #region TIN Editing
    /// <summary>
    /// Enforces pA–pB as a constraint, searching from the base class's default starting triangle.
    /// </summary>
    public void ConstrainEdge(int pA, int pB, bool isPerimeter, int enforcedFromIdx, TinEditLog log = null)
    {
        EnforceEdgeSegmentRetriangulate(pA, pB, isPerimeter, enforcedFromIdx, log);
    }

    /// <summary>
    /// Same as above but starts the search at t and leaves t at a triangle found on the way.
    /// </summary>
    public void ConstrainEdge(int pA, int pB, bool isPerimeter, int enforcedFromIdx, ref int t, TinEditLog log = null)
    {
        EnforceEdgeSegmentRetriangulate(pA, pB, isPerimeter, enforcedFromIdx, ref t, log);
    }

    /// <summary>
    /// Deconstrain the edge-segment. Keeps flipping edges until no
    /// surrounding edge needs a flip.
    /// </summary>
    /// <param name="pA"></param>
    /// <param name="pB"></param>
    /// <param name="t"></param>
    public void UnconstrainEdge(int pA, int pB, ref int t, TinEditLog log = null)
    {
        var triList = _tin.TriangleDefinition;
        // Locating pA moves t near the edge so the FindEdge calls below start close to it.
        _tin.FindTriangleAndNearestPointIndex(_tin.Points[pA], ref t, out _);

        (int, int) constraint = (pA > pB) ? (pB, pA) : (pA, pB);
        // The perimeter set is checked first; a pair in neither set throws before the mesh is
        // touched.
        if (_perimConstraints.ContainsKey(constraint))
        {
            _perimConstraints.Remove(constraint);
        }
        else if (_blineConstraints.ContainsKey(constraint))
        {
            _blineConstraints.Remove(constraint);
        }
        else
        {
            throw new DynamicMeshException("Tried to relax nonexistent constraint");
        }

        // Get the edge
        var edge = _tin.FindEdge(pA, pB, ref t, throwOnNotFound: false);
        // Flipping starts only when the released edge fails the Delaunay condition; otherwise the
        // mesh stays as it is.
        if (FlipNeeded(edge))
        {
            var unflipped = new HashSet<EdgeDefinition> { edge };

            // max number of edge relaxes is bounded by the number of possible edges
            for (int i = _tin.PointCount * _tin.PointCount; i > 0; i--)
            {
                if (unflipped.Count == 0)
                {
                    break;
                }
                var edgeToRelax = unflipped.First();
                unflipped.Remove(edgeToRelax);

                // Get the edges surrounding this edge that need to be checked
                int idx0 = triList[edgeToRelax.ATriangleIndex].Point((edgeToRelax.AEdge012 + 2) % 3);
                int idx1 = triList[edgeToRelax.BTriangleIndex].Point((edgeToRelax.BEdge012 + 2) % 3);
                var otherEdges = new EdgeDefinition[]
                {
                _tin.FindEdge(edgeToRelax.BPointIndex, idx0, ref t, throwOnNotFound: false),
                _tin.FindEdge(idx0, edgeToRelax.APointIndex,ref t,  throwOnNotFound: false),
                _tin.FindEdge(edgeToRelax.APointIndex, idx1,ref t,  throwOnNotFound: false),
                _tin.FindEdge(idx1, edgeToRelax.BPointIndex, ref t, throwOnNotFound: false)
                };
                // The flip rewrites the triangles these edges refer to, so their stored
                // definitions go stale; they are dropped here and re-found by endpoints after the
                // flip.
                foreach (var edgeToCheck in otherEdges)
                {
                    if (unflipped.Contains(edgeToCheck))
                    {
                        unflipped.Remove(edgeToCheck);
                    }
                }

                // Move an edge
                this.Flip(edgeToRelax, log);

                // Check to see if one of the surrounding edges needs to be flipped too
                foreach (var otherEdge in otherEdges)
                {
                    // Looks the edge up again by its endpoints because its triangle indices and
                    // face slots changed with the flip.
                    var otherEdge2 = _tin.FindEdge(otherEdge.APointIndex, otherEdge.BPointIndex, ref t, throwOnNotFound: false);
                    if (this.FlipNeeded(otherEdge2))
                    {
                        unflipped.Add(otherEdge2);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Swaps the diagonal pointIdx–i2 shared by triCW and triCCW for i1–j2, reusing both slots:
    /// newTriA (pointIdx, i1, j2) and newTriB (i1, i2, j2) face each other across i1–j2, and each
    /// outer face keeps the neighbour of the old face with the same endpoints. Both take triCW's
    /// deleted flag.
    /// </summary>
    private void Flip(int triCW, int triCCW, int pointIdx, TinEditLog log = null)
    {
        var triList = this.Tin.TriangleDefinition;
        TriangleDefinition triToRemoveFirst = triList[triCW];
        TriangleDefinition triToRemoveSecond = triList[triCCW];

        // Get the edges that will be moved
        int i0 = triToRemoveFirst.Point012ByGlobalIdx(pointIdx);
        int i1 = triToRemoveFirst.Point((i0 + 1) % 3);
        int i2 = triToRemoveFirst.Point((i0 + 2) % 3);
        int j0 = triToRemoveSecond.Point012ByGlobalIdx(pointIdx);
        int j2 = triToRemoveSecond.Point((j0 + 2) % 3);

        TriangleDefinition newTriA = new TriangleDefinition(pointIdx, i1, j2,
            triToRemoveFirst.AdjacentTriangleIdx(i0),
            triCCW,
            triToRemoveSecond.AdjacentTriangleIdx((j0 + 2) % 3),

            triToRemoveFirst.IsDeleted);

        TriangleDefinition newTriB = new TriangleDefinition(i1, i2, j2,
             triToRemoveFirst.AdjacentTriangleIdx((i0 + 1) % 3),
             triToRemoveSecond.AdjacentTriangleIdx((j0 + 1) % 3),
             triCW,

             triToRemoveFirst.IsDeleted);

        // Logging comes before the overwrite because LogDeleteTriangle is handed the old
        // definitions still in the list.
        if (log != null)
        {
            log.LogDeleteEdge(pointIdx, i2);
            log.LogDeleteTriangle(triList[triCW]);
            log.LogDeleteTriangle(triList[triCCW]);
            log.LogAddEdge(i1, j2);
            log.LogAddTriangle(newTriA);
            log.LogAddTriangle(newTriB);
        }

        // Create new triangles
        triList[triCW] = newTriA;
        triList[triCCW] = newTriB;

        // Fix adjacency
        FixAdjacents(triCW);
        FixAdjacents(triCCW);

        return;
    }

    private void Flip(EdgeDefinition edge, TinEditLog log = null)
    {
        // The edge's B point is the pivot, so the removed diagonal runs from it to the A
        // triangle's next-but-one vertex.
        Flip(edge.ATriangleIndex, edge.BTriangleIndex, edge.BPointIndex, log);
    }

    /// <summary>
    /// For each face i (points i to i+1) that has a neighbour, sets the neighbour's face running
    /// the opposite way, i+1 to i, to t; negative indices mean no neighbour and are skipped.
    /// </summary>
    public void FixAdjacents(int t)
    {
        TriangleDefinition tri = _tin.TriangleDefinition[t];
        for (int i = 0; i < 3; i++)
        {
            // Move this triangle's adjacency to adjacent triangle
            int t2 = tri.AdjacentTriangleIdx(i);
            if (t2 >= 0)
            {
                var ta2 = _tin.TriangleDefinition[t2];
                ta2.SetAdjacentTriangle(tri.Point((i + 1) % 3), tri.Point(i), t);
                _tin.TriangleDefinition[t2] = ta2;
            }
        }
    }


    /// <summary>
    /// Copies the definition into slot tNew and repoints its neighbours there; slot tOrig is left
    /// unchanged.
    /// </summary>
    public void MoveTriangle(int tOrig, int tNew)
    {
        _tin.TriangleDefinition[tNew] = _tin.TriangleDefinition[tOrig];

        this.FixAdjacents(tNew);

        return;
    }
    #endregion


    #region Interior fill
    public void AddInteriorFill(double bias = 0.70, double target = 1e10)
    {
        // Gives every location the same target and stretch rate.
        AddInteriorFill((Point p) =>
        {
            return new SizeParams(target, bias);
        });
    }

    /// <summary>
    /// Refines by inserting circumcenters of the worst triangles first. Priority is -radius /
    /// smallest vertex M, so r = 30 with minM = 10 gives -3 and delta 3, and refinement stops once
    /// the best delta drops below 1 + stretchRate (1.7 for rate 0.7). Each inserted point gets Z =
    /// target and M = the least neighbour M plus distance times stretchRate.
    /// </summary>
    public void AddInteriorFill(Func<Point, SizeParams> PointToSizeParameters)
    {
        int interiorInsertCount = 0;
        int activeInserted = 0;

        var triDefs = _tin.TriangleDefinition;

        // M starts as a copy of Z via TrackM; NaN entries become double.MaxValue so they never win
        // the minimum in QueueTriangle.
        _tin.TrackM(_tin.Z);
        for (int i = 0; i < _tin.PointCount; i++)
        {
            if (double.IsNaN(_tin.M[i]))
            {
                _tin.M[i] = double.MaxValue;
            }
        }

        var queue = new PriorityQueue<ActiveTriangle, double>();
        // Queues a triangle with a snapshot of its vertex indices so later reuse of the slot can
        // be detected; deleted triangles are ignored.
        void QueueTriangle(int t)
        {
            var td = triDefs[t];
            if (td.IsDeleted)
            {
                return;
            }

            double r = ConstrainedRadius(t);
            double minM = Math.Min(Math.Min(_tin.M[td.p0], _tin.M[td.p1]), _tin.M[td.p2]);
            // Because queue automatically sorts lowest values first.
            ActiveTriangle at = new()
            {
                p0 = td.p0,
                p1 = td.p1,
                p2 = td.p2,
                idx = t,
            };
            queue.Enqueue(at, (-r) / minM);
        }

        // Populate queue
        for (int t = 0; t < triDefs.Count; t++)
        {
            // Only seeds triangles whose centroid has a non-NaN, nonzero stretch rate; triangles
            // queued after insertions skip this filter.
            if (!triDefs[t].IsDeleted)
            {
                var p = PointToSizeParameters(_tin.Triangles[t].Centroid());
                if (!(double.IsNaN(p.stretchRate) || p.stretchRate == 0.0))
                {
                    QueueTriangle(t);
                }
            }
        }

        // Caps the number of refinement steps at the point count before refinement begins.
        int oldIndex = _tin.PointCount;

        // Refinement loop
        double delta = double.MaxValue;
        for (int i = 0; i < oldIndex; i++)
        {
            int t = -1;
            while (queue.Count > 0)
            {
                if (queue.TryDequeue(out var at, out var priority))
                {
                    // Entries whose slot no longer holds the same three vertices are stale and
                    // discarded until a current one is found.
                    if (triDefs[at.idx].p0 == at.p0 &&
                        triDefs[at.idx].p1 == at.p1 &&
                        triDefs[at.idx].p2 == at.p2)
                    {
                        delta = -priority;
                        t = at.idx;
                        break;
                    }
                }
            }

            if (t < 0)
            {
                // Queue is empty, done with refinement
                break;
            }

            var p = PointToSizeParameters(_tin.Triangles[t].Centroid());
            if (delta < 1.0 + p.stretchRate)
            {
                // Within suggested delta size,
                // and no longer need to refine.
                break;
            }

            // The candidate is only inserted if the walk from t reaches it without running into a
            // constrained face; a blocked candidate still uses up one step.
            Point pt = _tin.Triangles[t].CircumCircleCenter();
            if (FindConstrainedInsertion(pt, ref t, simpleCheck: false))
            {
                DynInsertPoint(pt, ref t, false, out var iPt);
                _tin.Z[iPt] = p.target;
                var iAround = _tin.PointsAroundPointCCW(iPt, t);
                double m = double.MaxValue;
                foreach (var i2 in iAround)
                {
                    // Neighbours flagged by Item2 are left out of the M minimum.
                    if (i2.Item2) continue;
                    double tryM = _tin.M[i2.Item1] + (_tin.Points[i2.Item1].DistanceTo(pt) * p.stretchRate);
                    m = Math.Min(m, tryM);
                }
                _tin.M[iPt] = m;

                interiorInsertCount++;

                // Requeues each deleted and appended index; deleted ones are dropped inside
                // QueueTriangle.
                foreach (var tri in dynCreatedTriangles)
                {
                    QueueTriangle(tri);
                    activeInserted++;
                }
            }
        }
    }



    /// <summary>
    /// Walks from triIdx toward the point by barycentric weights: a weight at or below 0.01 whose
    /// face is constrained gives false, a negative weight steps into the neighbour across that
    /// face, and a triangle needing no step gives true with triIdx set to it. Exhausting
    /// TriangleCount steps throws.
    /// </summary>
    public bool FindConstrainedInsertion(Point point, ref int triIdx, bool simpleCheck = false)
    {
        double nearPointTolerance = 0.01;

        // Tests only the start triangle: true when all three weights exceed 0.01, i.e. the point
        // is inside and clear of every edge.
        if (simpleCheck)
        {
            _tin.Triangles[triIdx].Contains(point, out var wts);
            return (wts.Weight0 > nearPointTolerance && wts.Weight1 > nearPointTolerance && wts.Weight2 > nearPointTolerance);
        }

        int i;
        for (i = 0; i < _tin.TriangleCount; i++)
        {
            _tin.Triangles[triIdx].Contains(point, out var weights);

            int moveTriangle = -1;
            for (int j = 0; j < 3; j++)
            {
                // Get the weight opposite of a triangle point
                double w0 = weights[j];

                // Find the next edge in clockwise order
                int j1 = (j + 1) % 3;
                if (w0 <= nearPointTolerance)
                {
                    if (TriFaceIsConstrained(triIdx, j1))
                    {
                        return false;
                    }
                    if (w0 < 0)
                    {
                        moveTriangle = _tin.TriangleDefinition[triIdx].AdjacentTriangleIdx(j1);
                        break;
                    }
                }
            }
            if (moveTriangle >= 0)
            {
                triIdx = moveTriangle;
            }
            else
            {
                return true;
            }
        }

        if (i == _tin.TriangleCount)
        {
            throw new DynamicMeshException("Triangulation for size function failed");
        }

        return false;
    }


    /// <summary>
    /// Each entry maps a segment to the region labels on its two sides, a negative label meaning
    /// none. Each label is filled once, from the first segment that names it, by flooding across
    /// unconstrained faces; the result gives each triangle its label or -1. A fill that reaches an
    /// already labelled triangle returns null with that spot in errorLocations.
    /// </summary>
    public List<int> LabelTrianglesFromConstraints(Dictionary<Segment, Tuple<int, int>> edgeLabels, out List<Tuple<Point, int, string>>? errorLocations)
    {
        errorLocations = null;
        Tin tin = Tin;
        int idx = 0;

        List<int> startTri = Enumerable.Repeat(-1, tin.TriangleCount).ToList();

        // Neighbour lookup returns the three adjacent indices; a move is allowed only between real
        // triangles and only across an unconstrained shared face.
        FloodFillHelper ff = new FloodFillHelper(
            tIdx =>
            {
                if (tIdx == -1) return null;
                TriangleDefinition td = tin.TriangleDefinition[(int)tIdx]; return new int[] { td.at0, td.at1, td.at2 };
            },
            (from, to) =>
            {
                if (from == -1 || to == -1) return false;
                TriangleDefinition td = tin.TriangleDefinition[(int)from];
                return !TriFaceIsConstrained((int)from, td.GetEdge012((int)to));
            }

            );


        // Labels already flood filled, so later segments with the same label skip it.
        var doneRegionEdges = new HashSet<int>();
        List<int> list = new List<int>(1);
        foreach (var pair in edgeLabels)
        {
            int[] indices = new int[] { pair.Value.Item1, pair.Value.Item2 };

            Segment seg = pair.Key;
            EdgeDefinition segEdge = EdgeDefinition.NullEdgeDefinition();
            int segDir = -1;

            for (int i = 0; i < 2; i++)
            {
                if (indices[i] >= 0 && !doneRegionEdges.Contains(indices[i]))
                {
                    if (segDir < 0)
                    {
                        // The edge is found between the TIN points nearest the segment's ends, so
                        // the ends need not match points exactly.
                        this.Tin.FindTriangleAndNearestPointIndex(seg.A, ref idx, out int pA);
                        this.Tin.FindTriangleAndNearestPointIndex(seg.B, ref idx, out int pB);
                        segEdge = this.Tin.FindEdge(pA, pB, ref idx, throwOnNotFound: false);
                        // segDir 0 means the edge is stored in the segment's direction, so label
                        // Item1 fills from the A triangle and Item2 from the B triangle; segDir 1
                        // swaps them.
                        if (segEdge.APointIndex == pA)
                        {
                            segDir = 0;
                        }
                        else
                        {
                            segDir = 1;
                        }
                    }


                    list.Clear();
                    if (segDir == i)
                    {
                        list.Add(segEdge.ATriangleIndex);
                    }
                    else
                    {
                        list.Add(segEdge.BTriangleIndex);
                    }


                    var ffList = ff.Start(list, true);

                    foreach (var t in ffList)
                    {
                        if (startTri[t] >= 0)
                        {
                            Point center = this.Tin.Triangles[t].Centroid();
                            errorLocations = new List<Tuple<Point, int, string>>
                            {
                                new Tuple<Point, int, string>(center, indices[i], $"Possible under-resolved channel near {center.X},{center.Y} and region {indices[i]}")
                            };
                            return null;
                        }
                        startTri[t] = indices[i];
                    }

                    doneRegionEdges.Add(indices[i]);
                }
            }
        }
        return startTri;
    }


    /// <summary>
    /// Walks from pA along the segment to pB, returning true when it crosses a constrained edge or
    /// passes through any vertex other than pB or ignorePoint, and false on reaching pB. Edges
    /// touching ignorePoint never count, and a pair already constrained is judged by that edge
    /// alone.
    /// </summary>
    public bool SegmentViolatesConstraints(int pA, int pB, ref int tri, int ignorePoint = -1)
    {
        _tin.FindTriangleAndNearestPointIndex(_tin.Points[pA], ref tri, out _);
        Segment seg = new Segment(_tin.Points[pA], _tin.Points[pB]);

        bool CrossPoint(int t) => (t != ignorePoint);
        bool CrossEdge(EdgeDefinition ed)
        {
            if (ed.APointIndex == ignorePoint ||
                ed.BPointIndex == ignorePoint)
            {
                return false;
            }
            return IsConstrained(ed.APointIndex, ed.BPointIndex);
        }
        bool CrossTriangle(int t) => false;
        bool FollowEdge(EdgeDefinition ed) => CrossEdge(ed);


        SpinFindTriangleToBisect(seg, pA, ref tri, out TriangleDefinition tridef, out int endpoint);

        if (IsConstrained(pA, pB))
        {
            return (FollowEdge(_tin.GetEdgeDefinition(tri, pA, pB)));
        }

        for (int i = 0; i < _tin.TriangleCount; i++)
        {
            int nextTri = -1;
            tridef = _tin.TriangleDefinition[tri];
            if (CrossTriangle(tri))
            {
                return true;
            }

            // Signed distances of the three vertices from the segment line, snapped to zero within
            // the tolerance so near-collinear vertices are treated as on it.
            double[] ds = new double[3];
            for (int j = 0; j < 3; j++)
            {
                ds[j] = seg.PerpendicularSignedDistance(_tin.Points[tridef.Point(j)]);
                if (Math.Abs(ds[j]) < this.TriangulationParameters.Tolerance)
                {
                    ds[j] = 0;
                }
            }

            for (int j = 0; j < 3; j++)
            {
                int j2 = (j + 1) % 3;
                // A sign change from negative to positive between j and j+1 means the segment
                // leaves through that face, so the walk moves to the triangle across it.
                if (ds[j] < 0 && ds[j2] > 0)
                {
                    // Crosses the edge between j and j+1
                    EdgeDefinition edge = _tin.GetEdgeDefinition(tri, tridef.Point(j), tridef.Point(j2));
                    if (CrossEdge(edge))
                    {
                        return true;
                    }

                    Debug.Assert(edge.ATriangleIndex == tri ||
                                 edge.BTriangleIndex == tri);
                    nextTri = edge.OtherTriangle(tri);
                    break;
                }
                else if (ds[j] == 0)
                {
                    // point j is coincident with the segment
                    int j3 = (j + 2) % 3;
                    int p0 = -1;
                    int p1 = -1;
                    // Only vertex j lies on the line: reaching pB ends the walk, any other vertex
                    // except ignorePoint is a violation, and ignorePoint becomes the restart
                    // point.
                    if (ds[j2] > 0 && ds[j3] < 0)
                    {
                        // point j is the only point on the segment
                        if (tridef.Point(j) == pB)
                        {
                            return false;
                        }
                        else if (CrossPoint(tridef.Point(j)))
                        {
                            return true;
                        }

                        p1 = tridef.Point(j);
                    }
                    else if (ds[j2] < 0 && ds[j3] > 0)
                    {
                        // Now we want the next intersection in this triangle - skip to next for loop iteration
                        continue;
                    }
                    else if (ds[j2] == 0)
                    {
                        Debug.Assert(ds[j3] != 0, "This app would have to be modding out a connecting line");
                        if (ds[j3] < 0)
                        {
                            p0 = tridef.Point(j2);
                            p1 = tridef.Point(j);
                        }
                        else
                        {
                            p0 = tridef.Point(j);
                            p1 = tridef.Point(j2);
                        }
                    }
                    else if (ds[j3] == 0)
                    {
                        Debug.Assert(ds[j2] != 0, "This app would have to be modding out a connecting line");
                        if (ds[j2] < 0)
                        {
                            p0 = tridef.Point(j);
                            p1 = tridef.Point(j3);
                        }
                        else
                        {
                            p0 = tridef.Point(j3);
                            p1 = tridef.Point(j);
                        }
                    }

                    if (p0 >= 0)
                    {
                        EdgeDefinition edge = this._tin.GetEdgeDefinition(tri, p0, p1);
                        if (FollowEdge(edge))
                        {
                            return true;
                        }
                    }

                    if (p1 == pB)
                    {
                        return false;
                    }

                    nextTri = tri;

                    // Restarts the walk from p1 with only the part of the segment still ahead.
                    Segment restOfSeg = new Segment(_tin.Points[p1], seg.B);
                    this.SpinFindTriangleToBisect(restOfSeg, p1, ref nextTri, out tridef, out endpoint);
                    break;
                }
            }

            tri = nextTri;
        }

        throw new Exception($"TIN traversal failed to terminate {seg.A} to {seg.B}");
    }


    protected override void FlagDeletedTriangles()
    {
        // Without polygons the ring-based routine decides deletion instead.
        if (_polygons.Count == 0)
        {
            FlagDeletedTriangles_SimpleRing();
            return;
        }

        // Every triangle starts flagged; only those reached by flooding from the B side of a
        // perimeter edge are kept.
        bool[] delTri = new bool[_tin.TriangleCount];
        for (int i = 0; i < delTri.Length; i++)
        {
            delTri[i] = true;
        }
        HashSet<EdgeDefinition> perimeterEdges = GetPerimeterEdges(out _, true);
        var floodFiller = GetFloodfiller(_tin, perimeterEdges);

        foreach (EdgeDefinition edge in perimeterEdges)
        {
            var fIdx = edge.BTriangleIndex;
            if (delTri[fIdx])
            {
                // flood from outside perimeter
                var floodOutEdges = floodFiller.Start(new int[] { fIdx }, true);
                foreach (var fEdge in floodOutEdges)
                {
                    delTri[fEdge] = false;
                }
            }
        }

        for (int i = 0; i < delTri.Length; i++)
        {
            if (delTri[i])
            {
                MarkDeleted(i);
            }
        }
    }
    #endregion

    /// <summary>
    /// Starts from the smaller distance between each segment end and its nearest TIN point, then
    /// lowers it to the distance to any constrained face of the triangle containing that end,
    /// counted only where the closest point falls between the face's ends. Ends 3 and 5 from their
    /// points with a constrained face 2 away give 2.
    /// </summary>
    public double Clearance(Segment seg, ref int tri)
    {
        this.Tin.FindTriangleAndNearestPointIndex(seg.A, ref tri, out int pA);
        int triA = tri;
        this.Tin.FindTriangleAndNearestPointIndex(seg.B, ref tri, out int pB);
        int triB = tri;

        double smallDist2 = Math.Min(seg.A.DistanceSquaredTo(this.Tin.Points[pA]), seg.B.DistanceSquaredTo(this.Tin.Points[pB]));

        sr(triA, seg.A, ref smallDist2);
        sr(triB, seg.B, ref smallDist2);
        return Math.Sqrt(smallDist2);

        void sr(int triTest, Point pnt, ref double minDist2)
        {
            TriangleDefinition td = this.Tin.TriangleDefinition[triTest];
            for (int i = 0; i < 3; i++)
            {
                // look for constrained edges
                if (!TriFaceIsConstrained(triTest, i))
                {
                    continue;
                }

                var segEd = new Segment(this.Tin.Points[td.EdgePointA(i)], this.Tin.Points[td.EdgePointB(i)]);

                double dist = segEd.DistanceToPointSquared(pnt.X, pnt.Y, out var pos);
                if (pos == RelativePosition.BetweenAandB)
                {
                    minDist2 = Math.Min(minDist2, dist);
                }
            }
        }
    }


    /// <summary>
    /// For each unconstrained face with a neighbour, tests the neighbour's opposite vertex against
    /// this triangle's circumcircle; any vertex inside sets the result false and, if a list is
    /// given, adds a message.
    /// </summary>
    public bool CheckDelaunay(List<string>? errors = null)
    {
        bool rv = true;
        for (int t = 0; t < Tin.TriangleCount; t++)
        {
            TriangleDefinition td = Tin.TriangleDefinition[t];
            for (int i = 0; i < 3; i++)
            {
                int tadj = td.AdjacentTriangleIdx(i);
                if (tadj < 0) continue;

                TriangleDefinition tda = Tin.TriangleDefinition[tadj];

                int p0 = td.Point(i);
                int p1 = td.Point((i + 1) % 3);
                if (IsConstrained(p0, p1))
                {
                    continue;
                }

                int p2 = td.Point((i + 2) % 3);
                int pa = tda.ThirdPoint(p0, p1); // Opposite point

                double inCirc = ApproxInCircle(Tin.Points[p0], Tin.Points[p1], Tin.Points[p2], Tin.Points[pa]);
                if (inCirc > 0)
                {
                    rv = false;

                    if (errors != null)
                    {
                        errors.Add($"Node {pa} inside CC for triangle {t}");
                    }
                }
            }
        }

        return rv;

        // Compares distance over radius with a relative tolerance: radius 2 and distance 1.9 give
        // 0.95, which counts as inside.
        double ApproxInCircle(Point a, Point b, Point c, Point test)
        {
            const double TOL = 1e-10;
            Circle circ = Triangle.ComputeCircumCircle(a, b, c);
            double ratio = circ.Center.DistanceTo(test) / circ.Radius;

            if (ratio < 1 - TOL) return 1; // inside
            if (ratio > 1 + TOL) return -1; // outside
            return 0; // mostly on
        }
    }


    public void DumpTin(string cmdFile = @"C:\Temp\cmd.json") => DumpTin(_tin, cmdFile);
    /// <summary>
    /// Writes a JSON command list: one entry sets the TIN serialized by TinJsonConverter, the next
    /// holds a Python script that plots its edges. File.Create overwrites any file already at the
    /// path.
    /// </summary>
    public static void DumpTin(Tin tin, string cmdFile = @"C:\Temp\cmd.json")
    {

        using FileStream createStream = File.Create(cmdFile);
        JsonSerializerOptions jsonSerializerOptions = new JsonSerializerOptions()
        {
            WriteIndented = true,
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
            Converters = { new TinJsonConverter() }
        };
        List<object> args = new List<object>()
        {
            new List<object>() { "SET", "dt_raw", tin },
            new List<object>() { "PYTHON", "\r\ndt=json_to_mesh(dt_raw)\r\nfig,ax=plt.subplots(num=1,clear=1)\r\nax.set_adjustable('datalim')\r\ndt.plot_edges(ax=ax,color='k',lw=0.5)\r\nax.axis('equal')\r\n" }
        };
        JsonSerializer.Serialize(createStream, args, jsonSerializerOptions);

    }

    /// <summary>
    /// Vertex snapshot taken when a triangle is queued, compared on dequeue to spot slots rewritten
    /// since.
    /// </summary>
    private struct ActiveTriangle
    {
        public int p0;
        public int p1;
        public int p2;
        public int idx;
    }

}
