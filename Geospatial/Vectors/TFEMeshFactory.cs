/*
 * Builds a Mesh from a perimeter, cell centre points and breaklines. It first triangulates the
 * centres, then burns segments into that TIN in a fixed order: the Voronoi-style faces between
 * neighbouring centres, then the perimeter, then each breakline. The mesh under construction lives
 * in _mesh, which the private properties forward to, and the tolerance derived from the perimeter
 * lives in _filterToleranceTIN, so every CreateMesh call replaces both. When TrackDiagnostics is
 * set, clones of the TIN are saved after each stage and after every insertion step. A second group
 * of helpers works on per-triangle cell ownership: TrianglePass assigns each triangle to a cell
 * and records edges blocked by a breakline, NeutralizeRecursive, GetNeutralTriangles, Floodfill
 * and NeutralizeTriangles hand unowned regions to the nearest adjacent cell, and
 * MergeTrianglesToPolygon traces a region's outline.
 */
using Geospatial.DataStructures;
using Geospatial.Vectors;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Utility.Progress;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Each CreateMesh call replaces _mesh and, when tracking, DiagnosticInfo, so one instance only
    /// holds the results of its last call.
    /// </summary>
    public class TFEMeshFactory
    {
        /// <summary>
        /// Count of leading TIN point indices that belong to no cell; PointToCellIndex subtracts
        /// it, so cell i corresponds to TIN point i + 8.
        /// </summary>
        private const int SuperTriCount = 8;

        /// <summary>
        /// Set by CreateMesh from the perimeter extent. It is both the triangulation tolerance and
        /// the distance TrianglePass uses to pad triangle bounds and to test whether a vertex lies
        /// on a breakline segment.
        /// </summary>
        private double _filterToleranceTIN;
        private Mesh _mesh;

        /// <summary>
        /// Keys into DiagnosticInfo.Tins, one for each stage snapshot that CreateMesh takes.
        /// </summary>
        public const string DiagBaseMeshTin = "Base Mesh Tin";

        public const string DiagMeshTinWithFaces = "Mesh Tin 1 (Faces)";

        public const string DiagMeshTinWithPerim = "Mesh Tin 2 (Perimeter)";

        public const string DiagMeshTinWithBlines = "Mesh Tin 3 (Breaklines)";

        /// <summary>
        /// When true, CreateMesh replaces DiagnosticInfo with a fresh instance and the burn steps
        /// append snapshots to it; the burn helpers rely on the instance CreateMesh creates.
        /// </summary>
        public bool TrackDiagnostics;

        public MeshDiagnosticInfo DiagnosticInfo;

        /// <summary>
        /// These forward to the current _mesh, so they throw NullReferenceException until
        /// CreateMesh has assigned it.
        /// </summary>
        private Extent Extent { get => _mesh.Extent; set => _mesh.Extent = value; }

        private List<FacePoint> FacePoints { get => _mesh.FacePoints; set => _mesh.FacePoints = value; }

        private List<Face> Faces { get => _mesh.Faces; set => _mesh.Faces = value; }
        private Cell[] Cells { get => _mesh.Cells; set => _mesh.Cells = value; }

        private Polygon Perimeter { get => _mesh.Perimeter; set => _mesh.Perimeter = value; }


        /// <summary>
        /// The perimeter must be non-null because its extent is computed at once, while a null
        /// breaklines list simply burns nothing. The cell centres become the TIN's mass points.
        /// Returns the new Mesh with Perimeter set, Cells allocated with one slot per centre, and
        /// FacePoints as an empty list.
        /// </summary>
        public Mesh CreateMesh(Polygon perimeter, IList<Point> cellCenters, IList<Polyline> breaklines, ProgressReporter reporter = null)
        {
            // A null reporter is replaced by ProgressReporter.None(), so the calls below always
            // receive a reporter.
            if (reporter == null)
                reporter = ProgressReporter.None();

            if (this.TrackDiagnostics)
            {
                this.DiagnosticInfo = new MeshDiagnosticInfo();
            }

            this._mesh = new Mesh();
            _mesh.Perimeter = perimeter;
            // The tolerance scales with the perimeter extent and is computed before triangulation
            // because the TIN factory parameters need it.
            this._filterToleranceTIN = MeshFactoryOperations.GetFilterTolerance(perimeter.ComputeExtent());


            List<int> duplicatePoints = new List<int>();
            TriangulationParameters triParams = new TriangulationParameters();
            // The enforced bounding rectangle starts from the perimeter extent and is passed
            // through RatioMBR together with the cell centres, so the triangulation frame takes
            // both into account.
            Extent factoryExtent = perimeter.ComputeExtent();
            factoryExtent = MeshFactoryOperations.RatioMBR(cellCenters, factoryExtent);
            triParams.Tolerance = this._filterToleranceTIN;
            triParams.EnforcedMBR = factoryExtent;
            // Duplicate centres are reported by index into duplicatePoints. Super triangles are
            // kept and no substitute perimeter is made, because BurnFaces later checks
            // IsSuperTriangle to reshape the faces that touch them.
            DelaunayTinFactory meshTinFactory = new DelaunayTinFactory(triParams)
            {
                MarkDuplicatePoints = (pt) => duplicatePoints.Add(pt),
                MarkSuperTrianglesDeletedIfNoPerimeter = false,
                EnforceFakePerimeterIfNoneProvided = false,
            };
            // Only the cell centres are triangulated here; perimeter and breaklines are passed as
            // null and burned in afterwards.
            Tin meshTin = meshTinFactory.ComputeTIN(perimeter: null, breaklines: null, massPoints: new PointCollection(cellCenters), reporter);
            if (this.TrackDiagnostics)
            {
                DiagnosticInfo.MeshTin = meshTin;
            }

            // One Cell slot per centre, indexed like cellCenters; the face-point list reserves
            // room for two points per centre.
            Cells = new Cell[cellCenters.Count];
            FacePoints = new List<FacePoint>(cellCenters.Count * 2);
            if (this.TrackDiagnostics)
            {
                // Snapshots are Clone results, taken so that each stored stage can be compared
                // with the later ones.
                DiagnosticInfo.Tins[DiagBaseMeshTin] = meshTin.Clone();
                DiagnosticInfo.StepByStep.Add(meshTin.Clone());
            }


            // Order matters: faces go in first, then the perimeter, then the breaklines, all into
            // the same TIN, so each stage snapshot shows the cumulative result.
            BurnFaces(meshTin, cellCenters, reporter);
            if (this.TrackDiagnostics)
            {
                var meshTinClone4 = meshTin.Clone();
                DiagnosticInfo.StepByStep.Add(meshTinClone4);
                DiagnosticInfo.Tins[DiagMeshTinWithFaces] = meshTinClone4;
            }


            Burn(meshTin, perimeter, isPerimeter: true);
            if (this.TrackDiagnostics)
            {
                var meshTinClone17 = meshTin.Clone();
                DiagnosticInfo.StepByStep.Add(meshTinClone17);
                DiagnosticInfo.Tins[DiagMeshTinWithPerim] = meshTinClone17;
            }


            // Breaklines use the polyline overload, which makes one insertion pass per polyline; a
            // null list is skipped.
            Burn(meshTin, breaklines, isBreakline: true);

            if (this.TrackDiagnostics)
            {
                var meshTinClone22 = meshTin.Clone();
                DiagnosticInfo.StepByStep.Add(meshTinClone22);
                DiagnosticInfo.Tins[DiagMeshTinWithBlines] = meshTinClone22;
            }

            return _mesh;
        }

        /// <summary>
        /// For each pair of neighbouring centres, builds the segment joining the circumcentres of
        /// the two triangles on either side of their shared edge. It then inserts all of these
        /// segments into the TIN in one batch. Each pair is handled once, and segments that are
        /// very short relative to the pair's spacing are dropped.
        /// </summary>
        private void BurnFaces(Tin meshTin, IList<Point> cells, ProgressReporter reporter)
        {
            List<Segment> facesToBurn = new List<Segment>();

            // Passed by ref across iterations, so each point search starts from the triangle found
            // for the previous centre; afterwards it is the triangle handed to TriEdgeTriCCW.
            int hintTriangle = 0;

            for (int cellIdx = 0; cellIdx < cells.Count; cellIdx++)
            {
                Point cellPoint = cells[cellIdx];
                int ptIdx;
                // ptIdx is the TIN point nearest this centre, and it is used for the neighbour
                // lookups because TIN point numbering is offset from cell numbering.
                meshTin.FindTriangleAndNearestPointIndexThreadsafe(cellPoint, ref hintTriangle, out ptIdx);

                // Each entry gives, for one edge around ptIdx, the triangle counter-clockwise of
                // the edge, the neighbouring point, and the triangle clockwise of it.
                var triEdgeTriCCW = meshTin.TriEdgeTriCCW(ptIdx, hintTriangle);

                for (int tecIdx = 0; tecIdx < triEdgeTriCCW.Count; tecIdx++)
                {
                    var set = triEdgeTriCCW[tecIdx];

                    int ccwTriIdx = set.Item1;
                    int neighborPointIdx = set.Item2;
                    int neighborCellIdx = PointToCellIndex(neighborPointIdx);
                    int clwTriIdx = set.Item3;

                    // Neighbours whose cell index falls outside the input range, such as the first
                    // eight TIN points that map to negative indices, produce no face.
                    if (neighborCellIdx < 0 || neighborCellIdx >= cells.Count)
                        continue;

                    // Each shared edge is seen from both endpoints, and only the visit where the
                    // neighbour's index is not lower emits it. Example: points 10 and 12 give a
                    // face while visiting 10 and are skipped while visiting 12.
                    if (neighborPointIdx < ptIdx)
                        continue;

                    Point ccwCircleCenter = meshTin.Triangle[ccwTriIdx].CircumCircleCenter();
                    Point clwCircleCenter = meshTin.Triangle[clwTriIdx].CircumCircleCenter();

                    // Faces shorter than 5% of the distance between the two centres are dropped.
                    // Example: centres 20 apart give a tolerance of 1, so circumcentres 0.8 apart
                    // yield no face, as when the two triangles are nearly co-circular.
                    double recommendedTolerance = (meshTin.Points[ptIdx]).DistanceTo(meshTin.Points[neighborPointIdx]) * 0.05;
                    double distBetweenCircles = ccwCircleCenter.DistanceTo(clwCircleCenter);
                    if (distBetweenCircles < recommendedTolerance)
                        continue;


                    Segment face = new Segment(ccwCircleCenter, clwCircleCenter);
                    // The circumcentre of a super triangle is never used as an endpoint. Instead
                    // the face is rebuilt as a segment of the same length, perpendicular to the
                    // line between the two centres, and moved so it starts on the other triangle's
                    // circumcentre. The clockwise case reverses the perpendicular first. If both
                    // triangles are super triangles, only the first branch runs.
                    bool ccwIsSuperTri = meshTin.IsSuperTriangle(ccwTriIdx);
                    bool clwIsSuperTri = meshTin.IsSuperTriangle(clwTriIdx);
                    if (ccwIsSuperTri)
                    {
                        Point b = (face.B);
                        double origLen = face.Length;

                        Segment angle = new Segment(meshTin.Points[ptIdx], meshTin.Points[neighborPointIdx]);
                        Segment perp = angle.PerpendicularSegment(origLen);
                        Vector backToB = (perp.A.To(b));
                        face = perp.Translate(backToB);
                    }
                    else if (clwIsSuperTri)
                    {
                        Point a = (face.A);
                        double origLen = face.Length;

                        Segment angle = new Segment(meshTin.Points[ptIdx], meshTin.Points[neighborPointIdx]);
                        Segment perp = angle.PerpendicularSegment(origLen).Reverse();
                        Vector backToA = (perp.A.To(a));
                        face = perp.Translate(backToA);
                    }

                    facesToBurn.Add(face);

                    if (TrackDiagnostics)
                    {
                        // Records the face together with the two cell indices it separates.
                        DiagnosticInfo.BurnedSegments.Add(new BurnedSegmentDiagnosticInfo(face, cellIdx, neighborCellIdx));
                    }
                }
            }

            // All faces are inserted after the loop, so every circumcentre above is computed from
            // the TIN before any face was burned.
            SimpleTinInsertion sti = new SimpleTinInsertion(meshTin);
            if (this.TrackDiagnostics)
            {
                // Each insertion step is cloned into StepByStep.
                sti.TrackDiagnosticSteps((tt) => DiagnosticInfo.StepByStep.Add(tt.Clone()));
            }

            sti.InsertSegments(facesToBurn);
        }

        /// <summary>
        /// Inserts one segment list, passing the edge flags through unchanged; a null list does
        /// nothing. A new SimpleTinInsertion is made per call, so diagnostic tracking is attached
        /// each time.
        /// </summary>
        private void Burn(Tin meshTin, IReadOnlyList<Segment> segments, bool? isPerimeter = null, bool? isBreakline = null)
        {
            if (segments == null)
                return;

            SimpleTinInsertion sti = new SimpleTinInsertion(meshTin);
            if (this.TrackDiagnostics)
            {
                sti.TrackDiagnosticSteps((tt) => DiagnosticInfo.StepByStep.Add(tt.Clone()));
            }
            sti.InsertSegments(segments, isPerimeter, isBreakline);
        }
        /// <summary>
        /// Burns each polyline as its own segment list by casting it to
        /// IReadOnlyList&lt;Segment&gt;; a null list does nothing.
        /// </summary>
        private void Burn(Tin meshTin, IList<Polyline> polylines, bool? isPerimeter = null, bool? isBreakline = null)
        {
            if (polylines == null)
                return;

            foreach (var polyline in polylines)
            {
                Burn(meshTin, (IReadOnlyList<Segment>)polyline, isPerimeter, isBreakline);
            }
        }


        /// <summary>
        /// Breadth-first search over triangle neighbours, one level per frontier, starting at
        /// startFromTri. It spreads only to triangles that share the start's triangleValues entry,
        /// are not deleted, and are not across an edge blocked in triangleEdgesBlocked. Returns
        /// every reached triangle, including the start. When stopIfTriangleIndexFound is reached,
        /// the search ends at once and that index is placed last, so callers test reachability with
        /// Last(). The default -1 never matches, because -1 neighbours are skipped.
        /// </summary>
        private List<int> Floodfill(Tin devTin, int startFromTri, int[] triangleValues, Dictionary<int, byte> triangleEdgesBlocked, int stopIfTriangleIndexFound = -1)
        {
            int startFromValue = triangleValues[startFromTri];

            HashSet<int> visited = new HashSet<int>();
            visited.Add(startFromTri);
            List<int> frontier = new List<int>();
            frontier.Add(startFromTri);
            List<int> nextFrontier;
            for (; frontier.Count > 0; frontier = nextFrontier)
            {
                nextFrontier = new List<int>();
                foreach (int current in frontier)
                {
                    TriangleDefinition triangleDefinition = devTin.TriangleDefinition[current];
                    int at0 = triangleDefinition.at0;
                    int at1 = triangleDefinition.at1;
                    int at2 = triangleDefinition.at2;

                    bool isPerimeterEdge0 = false, isPerimeterEdge1 = false, isPerimeterEdge2 = false;

                    // Bits 1, 2 and 4 block the edges toward at0, at1 and at2, the layout
                    // TrianglePass writes. Only the bits of the triangle being left are read.
                    byte neutralEdges;
                    if (triangleEdgesBlocked.TryGetValue(current, out neutralEdges))
                    {
                        if ((neutralEdges & 1) > 0)
                            isPerimeterEdge0 = true;

                        if ((neutralEdges & 2) > 0)
                            isPerimeterEdge1 = true;

                        if ((neutralEdges & 4) > 0)
                            isPerimeterEdge2 = true;
                    }


                    // A neighbour enters the next frontier only once, guarded by visited; -1 means
                    // no neighbour.
                    if (at0 != -1
                        && triangleValues[at0] == startFromValue
                        && !devTin.TriangleDefinition[at0].IsDeleted
                        && !isPerimeterEdge0
                        && !visited.Contains(at0))
                    {
                        visited.Add(at0);
                        nextFrontier.Add(at0);

                        // Early exit: the target is moved to the end of the list, and the other
                        // entries follow HashSet enumeration order.
                        if (at0 == stopIfTriangleIndexFound)
                            return visited.Where(t => t != stopIfTriangleIndexFound).Concat(new[] { stopIfTriangleIndexFound }).ToList();

                    }
                    if (at1 != -1
                        && triangleValues[at1] == startFromValue
                        && !devTin.TriangleDefinition[at1].IsDeleted
                        && !isPerimeterEdge1
                        && !visited.Contains(at1))
                    {
                        visited.Add(at1);
                        nextFrontier.Add(at1);
                        if (at1 == stopIfTriangleIndexFound)
                            return visited.Where(t => t != stopIfTriangleIndexFound).Concat(new[] { stopIfTriangleIndexFound }).ToList();
                    }
                    if (at2 != -1
                        && triangleValues[at2] == startFromValue
                        && !devTin.TriangleDefinition[at2].IsDeleted
                        && !isPerimeterEdge2
                        && !visited.Contains(at2))
                    {
                        visited.Add(at2);
                        nextFrontier.Add(at2);

                        if (at2 == stopIfTriangleIndexFound)
                            return visited.Where(t => t != stopIfTriangleIndexFound).Concat(new[] { stopIfTriangleIndexFound }).ToList();
                    }
                }
            }
            // With no stop target, or if it was never reached, the list is in HashSet enumeration
            // order, which need not match visiting order.
            return visited.ToList();
        }

        /// <summary>
        /// Repeats NeutralizeTriangles passes until no unowned, undeleted triangles remain or a
        /// pass leaves their count unchanged, so regions that cannot be assigned do not loop
        /// forever. Example: 10 neutral triangles, pass one leaves 3, pass two still leaves 3, so
        /// the next check sees no change and stops.
        /// </summary>
        private void NeutralizeRecursive(Tin devTin, int ptIndexStartFrom, int[] triOwner, List<int>[] cellTris, Dictionary<int, byte> triangleEdgesBlocked, List<Polygon> bucketPolys = null)
        {
            int prevNumNeutral = -1;
            while (true)
            {
                var neutralTriangles = GetNeutralTriangles(devTin, triOwner);

                if (neutralTriangles.Count == prevNumNeutral)
                {
                    List<Point> cp = new List<Point>();
                    foreach (var v in neutralTriangles)
                    {
                        cp.Add(devTin.Triangle[v].Centroid());
                    }

                    break;
                }
                prevNumNeutral = neutralTriangles.Count;


                if (neutralTriangles.Count == 0)
                    break;

                NeutralizeTriangles(devTin, ptIndexStartFrom, triOwner, cellTris, triangleEdgesBlocked, neutralTriangles, bucketPolys);
            }
        }

        /// <summary>
        /// Handles each connected region of unowned triangles once, using flags indexed by position
        /// in neutralTriangles. Each triangle in a region joins whichever neighbouring cell,
        /// reached across an unblocked edge, has its point nearest the triangle's centroid.
        /// Triangles that then cannot reach their new cell through same-owner, unblocked neighbours
        /// become unowned again, for a later pass.
        /// </summary>
        private void NeutralizeTriangles(Tin devTin, int ptIndexStartFrom, int[] triOwner, List<int>[] cellTris, Dictionary<int, byte> triangleEdgesBlocked, List<int> neutralTriangles, List<Polygon> bucketPolys = null)
        {
            BitArray flags = new BitArray(neutralTriangles.Count);
            for (int ntIdx = 0; ntIdx < neutralTriangles.Count; ntIdx++)
            {
                if (flags[ntIdx])
                    continue;

                int startFrom = neutralTriangles[ntIdx];
                // Neutral triangles carry owner -1, so flooding on triOwner collects the connected
                // unowned region around this one, stopping at blocked edges.
                var tris = Floodfill(devTin, startFrom, triOwner, triangleEdgesBlocked, -1);

                if (bucketPolys != null)
                {
                    bucketPolys.Add(MergeTrianglesToPolygon(devTin, tris));
                }

                Dictionary<int, Point> adjacencies = new Dictionary<int, Point>();
                foreach (var tri in tris)
                {
                    // Every triangle in the region is unowned and undeleted, so it is in
                    // neutralTriangles and is marked as handled.
                    flags[neutralTriangles.IndexOf(tri)] = true;

                    TriangleDefinition def = devTin.TriangleDefinition[tri];
                    int t0_a = def.at0;
                    int t1_a = def.at1;
                    int t2_a = def.at2;

                    // Owner of each neighbour, or -1 when there is no neighbour; unowned
                    // neighbours also give -1 and are therefore never candidates.
                    int t0_c = t0_a == -1 ? -1 : triOwner[def.at0];
                    int t1_c = t1_a == -1 ? -1 : triOwner[def.at1];
                    int t2_c = t2_a == -1 ? -1 : triOwner[def.at2];


                    bool isPerimeterEdge0 = false, isPerimeterEdge1 = false, isPerimeterEdge2 = false;

                    byte neutralEdges = 0;
                    if (triangleEdgesBlocked.TryGetValue(tri, out neutralEdges))
                    {
                        if ((neutralEdges & 1) > 0)
                            isPerimeterEdge0 = true;

                        if ((neutralEdges & 2) > 0)
                            isPerimeterEdge1 = true;

                        if ((neutralEdges & 4) > 0)
                            isPerimeterEdge2 = true;
                    }


                    // A cell is added as a candidate once, keyed by its index and placed at TIN
                    // point ptIndexStartFrom + cell index.
                    if (t0_c != -1 && !isPerimeterEdge0 && !adjacencies.ContainsKey(t0_c))
                        adjacencies.Add(t0_c, devTin.Points[ptIndexStartFrom + t0_c]);

                    if (t1_c != -1 && !isPerimeterEdge1 && !adjacencies.ContainsKey(t1_c))
                        adjacencies.Add(t1_c, devTin.Points[ptIndexStartFrom + t1_c]);

                    if (t2_c != -1 && !isPerimeterEdge2 && !adjacencies.ContainsKey(t2_c))
                        adjacencies.Add(t2_c, devTin.Points[ptIndexStartFrom + t2_c]);
                }

                // A region with no owned neighbour across an open edge stays unowned.
                if (adjacencies.Count == 0)
                {
                    // skip it
                    continue;
                }


                foreach (var tri in tris)
                {
                    // do proximity
                    Point tc = devTin.Triangle[tri].Centroid();
                    // The candidate whose point is nearest the triangle's centroid becomes the
                    // owner.
                    int addTo = adjacencies.OrderBy(kvp => kvp.Value.DistanceTo(tc)).First().Key;
                    triOwner[tri] = addTo;
                    cellTris[addTo].Add(tri);
                }

                // shared edges
                foreach (var tri in tris)
                {
                    int owner = triOwner[tri];

                    // Reachability is tested toward the first triangle in the owner's list. If the
                    // flood through same-owner triangles cannot reach it, this triangle is
                    // detached and left for the next pass.
                    int start = cellTris[owner].First();
                    var floodsto = Floodfill(devTin, tri, triOwner, triangleEdgesBlocked, start);
                    if (floodsto.Last() != start)
                    {
                        triOwner[tri] = -1;
                        cellTris[owner].Remove(tri);
                    }
                }
            }
        }

        /// <summary>
        /// Unowned means triOwner -1, and deleted triangles are excluded so they are never
        /// reassigned. Indices follow triOwner, which TrianglePass sizes to the TIN's triangle
        /// count.
        /// </summary>
        private List<int> GetNeutralTriangles(Tin devTin, int[] triOwner)
        {
            List<int> neutralTriangles = new List<int>();
            for (int i = 0; i <= triOwner.Count() - 1; i++)
            {
                if (triOwner[i] == -1)
                {
                    if (devTin.TriangleDefinition[i].IsDeleted)
                        continue;

                    neutralTriangles.Add(i);
                }
            }

            return neutralTriangles;
        }

        /// <summary>
        /// Rebuilds the ownership tables from scratch for one breakline: triOwner and cellTris are
        /// reallocated and triangleEdgesBlocked is refilled. A triangle edge is blocked when some
        /// nearby breakline segment passes within _filterToleranceTIN of both of its endpoints.
        /// blockedSegs gets one two-point polyline per such match, so an edge near several segments
        /// appears more than once.
        /// </summary>
        private void TrianglePass(Tin devTin, int cellCt, int ptIndexStartFrom, Polyline breakline, ref List<int>[] cellTris, ref int[] triOwner, ref Dictionary<int, byte> triangleEdgesBlocked, out List<Polyline> blockedSegs)
        {
            triOwner = new int[devTin.TriangleCount];
            cellTris = new List<int>[cellCt];

            SpatialIndex<int> index;

            for (int i = 0; i <= cellCt - 1; i++)
            {
                cellTris[i] = new List<int>(8);
            }

            blockedSegs = new List<Polyline>();
            triangleEdgesBlocked = new Dictionary<int, byte>();

            // The spatial index over breakline segment indices lets each triangle test only the
            // segments that meet its box padded by the tolerance.
            index = SpatialIndex.ComputeSegmentSpatialIndex(breakline);
            for (int i = 0; i < devTin.TriangleCount; i++)
            {
                TriangleDefinition def = devTin.TriangleDefinition[i];
                int p0 = def.p0;
                int p1 = def.p1;
                int p2 = def.p2;

                Point p0pt = devTin.Points[p0];
                Point p1pt = devTin.Points[p1];
                Point p2pt = devTin.Points[p2];

                double maxX, minX, maxY, minY;
                Utility.MathHelpers.MaxMin3(p0pt.X, p1pt.X, p2pt.X, out maxX, out minX);
                Utility.MathHelpers.MaxMin3(p0pt.Y, p1pt.Y, p2pt.Y, out maxY, out minY);

                var indexingsegs = index.GetElements(minX - _filterToleranceTIN, maxX + _filterToleranceTIN, minY - _filterToleranceTIN, maxY + _filterToleranceTIN, true);
                byte neutralEdges = 0;
                foreach (int segidx in indexingsegs)
                {
                    var seg = breakline.Segments[segidx];
                    bool p0c = seg.CloseTo(p0pt, this._filterToleranceTIN);
                    bool p1c = seg.CloseTo(p1pt, this._filterToleranceTIN);
                    bool p2c = seg.CloseTo(p2pt, this._filterToleranceTIN);

                    bool mark0 = false;
                    bool mark1 = false;
                    bool mark2 = false;

                    // Edge bits are 1 for p0–p1, 2 for p1–p2 and 4 for p2–p0, matching the
                    // neighbour order at0, at1, at2 that Floodfill and NeutralizeTriangles read.
                    if (p0c && p1c)
                    {
                        mark0 = true;
                    }
                    if (p1c && p2c)
                    {
                        mark1 = true;
                    }
                    if (p2c && p0c)
                    {
                        mark2 = true;
                    }

                    if (mark0)
                    {
                        neutralEdges |= 1;
                        blockedSegs.Add(new Polyline(new[] { p0pt, p1pt }));
                    }
                    if (mark1)
                    {
                        neutralEdges |= 2;
                        blockedSegs.Add(new Polyline(new[] { p1pt, p2pt }));
                    }
                    if (mark2)
                    {
                        neutralEdges |= 4;
                        blockedSegs.Add(new Polyline(new[] { p0pt, p2pt }));
                    }
                }

                if (neutralEdges != 0)
                {
                    triangleEdgesBlocked.Add(i, neutralEdges);
                }


                // The owner is the first vertex, in p0, p1, p2 order, whose index minus
                // ptIndexStartFrom is a valid cell index. Example: with ptIndexStartFrom 8 and 20
                // cells, vertices 3, 12 and 40 give offsets -5, 4 and 32, so the owner is cell 4.
                // A triangle with no such vertex gets -1.
                var p0ptOff = p0 - ptIndexStartFrom;
                if (p0ptOff >= 0 && p0ptOff < cellCt)
                {
                    cellTris[p0ptOff].Add(i);
                    triOwner[i] = p0ptOff;
                }
                else
                {
                    var p1ptOff = p1 - ptIndexStartFrom;
                    if (p1ptOff >= 0 && p1ptOff < cellCt)
                    {
                        cellTris[p1ptOff].Add(i);
                        triOwner[i] = p1ptOff;
                    }
                    else
                    {
                        var p2ptOff = p2 - ptIndexStartFrom;
                        if (p2ptOff >= 0 && p2ptOff < cellCt)
                        {
                            cellTris[p2ptOff].Add(i);
                            triOwner[i] = p2ptOff;
                        }
                        else
                        {
                            // unmarked triangle for part of a neutral / overlapping bucket
                            triOwner[i] = -1;
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Lists, with no clipping, a segment between the circumcentres of every pair of adjacent
        /// triangles whose shared edge has both endpoints above index 7. faceSegs is a flat list of
        /// point pairs, and facePlineStarts holds the index of each pair's first point, so it reads
        /// 0, 2, 4 and so on.
        /// </summary>
        private void GetNaiiveFaceSegments(Tin baseTin, out List<Point> faceSegs, out List<int> facePlineStarts)
        {
            List<Point> ccpts = new List<Point>(baseTin.Triangles.Count);
            for (int i = 0; i < baseTin.Triangles.Count; i++)
            {
                ccpts.Add(baseTin.Triangle[i].CircumCircleCenter());
            }

            // flags marks triangles already processed; a flagged neighbour has already emitted the
            // shared edge, so each edge is output once.
            BitArray flags = new BitArray(baseTin.Triangles.Count);

            faceSegs = new List<Point>((int)(baseTin.Points.Count / 2.0));
            facePlineStarts = new List<int>();
            int plineIndex = 0;

            // Point indices 0 to 7 are excluded, the same eight that PointToCellIndex offsets
            // away.
            int SuperTriIndiciesMax = 7;

            for (int i = 0; i < baseTin.Triangles.Count; i++)
            {
                TriangleDefinition tri = baseTin.TriangleDefinition[i];
                int t0 = tri.at0;
                int t1 = tri.at1;
                int t2 = tri.at2;

                int p0 = tri.p0;
                int p1 = tri.p1;
                int p2 = tri.p2;


                var triCc = ccpts[i];


                // at0 faces the p0–p1 edge, at1 the p1–p2 edge and at2 the p2–p0 edge, and the
                // vertex tests follow that pairing.
                if (t0 != -1 && !flags[t0] && p0 > SuperTriIndiciesMax && p1 > SuperTriIndiciesMax)
                {
                    faceSegs.Add(triCc);
                    faceSegs.Add(ccpts[t0]);

                    facePlineStarts.Add(plineIndex);
                    plineIndex += 2;
                }

                if (t1 != -1 && !flags[t1] && p2 > SuperTriIndiciesMax && p1 > SuperTriIndiciesMax)
                {
                    faceSegs.Add(triCc);
                    faceSegs.Add(ccpts[t1]);

                    facePlineStarts.Add(plineIndex);
                    plineIndex += 2;
                }

                if (t2 != -1 && !flags[t2] && p0 > SuperTriIndiciesMax && p2 > SuperTriIndiciesMax)
                {
                    faceSegs.Add(triCc);
                    faceSegs.Add(ccpts[t2]);

                    facePlineStarts.Add(plineIndex);
                    plineIndex += 2;
                }

                flags[i] = true;
            }
        }

        /// <summary>
        /// Traces the outline of a group of triangles as a Polygon. It collects every edge whose
        /// neighbour lies outside the group, including edges with no neighbour at all. The walk
        /// then chains these edges by shared vertices, starting from the last one collected, until
        /// it returns to that edge's second point.
        /// </summary>
        private Polygon MergeTrianglesToPolygon(Tin devTin, List<int> tris)
        {
            var hashSet = new System.Collections.Generic.HashSet<int>(tris);
            var nonSharedEdgePoints = new List<System.Tuple<int, int>>();

            foreach (var tri in hashSet)
            {
                TriangleDefinition def = devTin.TriangleDefinition[tri];
                int t0 = def.at0;
                int t1 = def.at1;
                int t2 = def.at2;

                int p0 = def.p0;
                int p1 = def.p1;
                int p2 = def.p2;

                if (!hashSet.Contains(t0))
                {
                    nonSharedEdgePoints.Add(new System.Tuple<int, int>(p0, p1));
                }
                if (!hashSet.Contains(t1))
                {
                    nonSharedEdgePoints.Add(new System.Tuple<int, int>(p1, p2));
                }
                if (!hashSet.Contains(t2))
                {
                    nonSharedEdgePoints.Add(new System.Tuple<int, int>(p2, p0));
                }
            }

            // An empty group has no boundary edges, so Last throws.
            List<Point> polyPoints = new List<Point>(8);
            var next1 = nonSharedEdgePoints.Last();
            var curPt = next1.Item1;
            var endPt = next1.Item2;
            polyPoints.Add(devTin.Points[curPt]);


            nonSharedEdgePoints.RemoveAt(nonSharedEdgePoints.Count - 1);



            while (true)
            {
                if (nonSharedEdgePoints.Count == 0)
                {
                    throw new InvalidOperationException("Triangle group boundary could not be closed");
                }
                // Edges are matched at either end, and the walk moves on to the other endpoint. It
                // throws if no edge touches the current point or if the edges run out before the
                // ring closes.
                var nextSegment = nonSharedEdgePoints.FirstOrDefault(kvp => kvp.Item1 == curPt || kvp.Item2 == curPt);
                if (nextSegment == null)
                    throw new InvalidOperationException("Triangle group boundary could not be closed");

                nonSharedEdgePoints.Remove(nextSegment);
                if (nextSegment.Item1 == curPt)
                {
                    curPt = nextSegment.Item2;
                    polyPoints.Add(devTin.Points[curPt]);
                    if (curPt == endPt)
                    {
                        break;
                    }
                }
                else
                {
                    curPt = nextSegment.Item1;
                    polyPoints.Add(devTin.Points[curPt]);
                    if (curPt == endPt)
                    {
                        break;
                    }
                }
            }


            Polygon poly = new Polygon(polyPoints);
            // A ring with positive Area is reversed; any other ring is returned in traced order.
            if (poly.Area > 0)
            {
                poly.Reverse();
            }
            return poly;
        }


        /// <summary>
        /// Cell i is TIN point i + 8. Example: point 8 is cell 0, while point 7 maps to -1, which
        /// BurnFaces treats as outside the cells.
        /// </summary>
        private static int PointToCellIndex(int pIdx) => pIdx - SuperTriCount;
        private static int CellToPointIndex(int cIdx) => cIdx + SuperTriCount;




    }
}
