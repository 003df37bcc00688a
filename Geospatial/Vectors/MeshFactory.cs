/*
 * Builds a polygonal cell mesh inside a perimeter polygon from a list of cell-center points and,
 * optionally, breaklines, and stores the cells, faces and facepoints on a Mesh. CreateMeshInternal
 * runs a fixed pipeline. It validates the input, triangulates the centers, turns triangle
 * adjacency into cells and faces, and places facepoints at circumcenters or perimeter projections.
 * It then splits perimeter cells, checks connectivity, snaps facepoints to breaklines, collapses
 * short faces, computes statistics, adds virtual cells and runs final checks. Every stage reads
 * and writes the shared _mesh field through the wrapper properties, so the stages must run in this
 * order. A failed check writes a status, a message and bad indexes onto the mesh and returns it at
 * once, while an exception yields a null mesh with an error status.
 */
using Geospatial.Core;
using Geospatial.DataStructures;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;
using Utility.Progress;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Holds the state of one mesh build in its fields; the static entry points create a fresh
    /// instance for every call, so nothing carries over between meshes except the static flag.
    /// </summary>
    public class MeshFactory
    {
        #region Fields and Properties

        /// <summary>
        /// Derived from the perimeter extent at the start of each build. It is the triangulation
        /// tolerance, the buffer for the points-outside-perimeter test and the trim length used by
        /// the perimeter-match test in SetFacepoints.
        /// </summary>
        private double _filterToleranceTIN;
        /// <summary>
        /// The mesh being built. CreateMeshInternal replaces it at the start of each run, and every
        /// wrapper property below reads and writes through it, so they throw NullReferenceException
        /// if used before that.
        /// </summary>
        private Mesh _mesh;

        /// <summary>
        /// These wrappers forward straight to _mesh; assigning one replaces the list or array held
        /// by the mesh itself. SqueezeNullFFP and AddVirtualCells rely on this to swap in rebuilt
        /// collections.
        /// </summary>
        private Extent Extent { get => _mesh.Extent; set => _mesh.Extent = value; }
        private List<FacePoint> FacePoints { get => _mesh.FacePoints; set => _mesh.FacePoints = value; }
        private List<Face> Faces { get => _mesh.Faces; set => _mesh.Faces = value; }
        private Cell[] Cells { get => _mesh.Cells; set => _mesh.Cells = value; }
        private Polygon Perimeter { get => _mesh.Perimeter; set => _mesh.Perimeter = value; }
        /// <summary>
        /// Public pass-through to the mesh flag. SetFacepoints raises it when a boundary face
        /// cannot be matched to two projections on the perimeter.
        /// </summary>
        public bool FatalPerimeterError
        {
            get => _mesh.FatalPerimeterError; set => _mesh.FatalPerimeterError = value;
        }
        /// <summary>
        /// AddVirtualCells reads CellCount as the index at which the appended virtual cells begin.
        /// </summary>
        private int CellCount { get => _mesh.CellCount; }
        private int FaceCount { get => _mesh.FaceCount; }
        private int FacePointCount { get => _mesh.FacePointCount; }

        #endregion

        #region Public Meshmaking Methods

        /// <summary>
        /// When true, CreateMeshInternal creates DiagnosticInfo, and the stages store the perimeter
        /// TIN, the mesh TIN and the cell connectivity graph in it.
        /// </summary>
        public bool TrackDiagnostics = false;
        public MeshDiagnosticInfo DiagnosticInfo = null;

        /// <summary>
        /// Static entry point. Breaklines and reporter may be null, and the outcome is reported
        /// through the returned mesh's status rather than by throwing.
        /// </summary>
        public static Mesh CreateMesh(Polygon perimeter, IList<Point> cellCenters, IList<Polyline> breaklines = null, ProgressReporter reporter = null)
        {
            var meshFactory = new MeshFactory();
            return meshFactory.CreateMeshInternal(perimeter, cellCenters, breaklines, reporter);
        }

        /// <summary>
        /// DiagnosticInfo is created before any validation, so the out value is filled even when
        /// the build stops early; it then holds only what the stages reached.
        /// </summary>
        public static Mesh CreateMeshWithDiagnostics(Polygon perimeter, IList<Point> cellCenters, IList<Polyline> breaklines, ProgressReporter reporter, out MeshDiagnosticInfo diagnostics)
        {
            var meshFactory = new MeshFactory();
            meshFactory.TrackDiagnostics = true;
            var mesh = meshFactory.CreateMeshInternal(perimeter, cellCenters, breaklines, reporter);
            diagnostics = meshFactory.DiagnosticInfo;
            return mesh;
        }

        /// <summary>
        /// Static, so it is shared by every factory. When true, ApplyBreaklines uses the full
        /// magnetic radius, magnetization prefers nearby breakline intersections, and a move may
        /// collapse the smallest adjacent face.
        /// </summary>
        public static bool EnableTestMagnetizationChanges = true;
        #endregion

        #region Private Meshmaking Methods

        /// <summary>
        /// Primary high-level method for computing a mesh
        /// </summary>
        /// <param name="perimeter"></param>
        /// <param name="cellCenters"></param>
        /// <param name="breaklines"></param>
        /// <param name="reporter"></param>
        /// <returns></returns>
        private Mesh CreateMeshInternal(Polygon perimeter, IList<Point> cellCenters, IList<Polyline> breaklines, ProgressReporter reporter = null)
        {
            // A no-op reporter replaces null so that later progress calls need no checks.
            if (reporter == null)
                reporter = ProgressReporter.None();
            // The elapsed time only reaches the success message; early returns and the exception
            // path never read it.
            var sw = System.Diagnostics.Stopwatch.StartNew();
            try
            {
                //Initialization
                _mesh = new Mesh();
                // Created before validation so that early failures still hand back a diagnostics
                // object.
                if (TrackDiagnostics) DiagnosticInfo = new MeshDiagnosticInfo();

                #region Input Data Checking

                reporter.ReportMessage("Validating input data...");
                // On failure ValidateInput has already written the status and message; the mesh
                // returned has no cells.
                if (!ValidateInput(perimeter, cellCenters)) return _mesh;

                // All later steps use the polygon returned by GetCCWPerimeter instead of the
                // caller's polygon, and ComputeFPPrev and Project receive it as the ccw perimeter.
                Perimeter = GetCCWPerimeter(perimeter);
                Extent = Perimeter.ComputeExtent();
                // Computed from the extent of the oriented perimeter, so it scales with the size
                // of the area.
                _filterToleranceTIN = MeshFactoryOperations.GetFilterTolerance(Perimeter.ComputeExtent());

                // The perimeter development TIN is the point-in-area test used for cell centers,
                // circumcenters and segment midpoints in the later stages.
                var perimDevTIN = GetPerimeterTin(Perimeter);
                if(TrackDiagnostics) DiagnosticInfo.PerimeterDevTin = perimDevTIN;
                
                // On failure the offending input indexes are stored as BadIndexes, and Cells is
                // filled with the input points so that they can still be drawn.
                if (!ValidatePointsInsidePerim(cellCenters, perimDevTIN)) return _mesh;
                reporter.ReportProgress(2);

                Polygon filteredPolygon = null;
                Tin filteredPolyDevTIN = null;
                if (filteredPolygon != null)
                    filteredPolyDevTIN = GetPerimeterTin(filteredPolygon);
                else
                    filteredPolyDevTIN = perimDevTIN;

                #endregion

                #region Mesh TIN Creation 
                reporter.ReportMessage("Creating the Mesh TIN...");
                // This scaled child reporter is passed both to TIN creation and to
                // SetCellsAndFaces.
                var meshTinReporter = reporter.WithProgressModifier(2, .6f);
                if (!GetValidateMeshTIN(cellCenters, out Tin meshTIN, Extent, meshTinReporter))
                    return _mesh;
                // Progress is a running total of stage weights: 2 for validation plus 60 for the
                // TIN. Later calls add 27, 6, 3 and 2, giving 100 in all.
                reporter.ReportProgress(2 + 60);
                #endregion

                #region TIN-to-Cell Conversion
                // The first eight TIN points are skipped as super-triangle points, so cell i
                // corresponds to TIN point i + 8 throughout SetCellsAndFaces.
                Cells = new Cell[meshTIN.Points.Count - 8];
                
                // Estimating the number of facepoints needed.
                FacePoints = new List<FacePoint>((int)Math.Pow(2, Math.Floor(Math.Log(Cells.Length, 2))));

                reporter.ReportMessage("Setting Cell/Face connectivity...");
                // Indexes perimeter segment numbers by location. SetCellsAndFaces and
                // SetFacepoints both query it to limit intersection tests to nearby segments.
                var perimeterSpatialIndex = SpatialIndex.ComputeSegmentSpatialIndex(Perimeter);
                SetCellsAndFaces(meshTIN, perimDevTIN, filteredPolyDevTIN, perimeterSpatialIndex, meshTinReporter);
                reporter.ReportProgress(2 + 60 + 27);

                // Drops this method's reference to the TIN once cells and faces exist;
                // DiagnosticInfo.MeshTin still holds it when diagnostics are tracked.
                meshTIN = null;
                #endregion

                #region Facepoint Setting and Connectivity
                reporter.ReportMessage("Generating Facepoints...");
                // Must follow SetCellsAndFaces, because it walks around each cell's faces in their
                // stored CW/CCW order to place facepoints.
                if (!SetFacepoints(perimeterSpatialIndex, perimDevTIN)) return _mesh;

                reporter.ReportProgress(2 + 60 + 27 + 6);
                #endregion

                // Runs after facepoints exist, because it inserts new facepoints along perimeter
                // faces of perimeter cells.
                InternalFacepointInsertions();

                #region Non-Zero Checking
                reporter.ReportMessage("Validating Mesh connectivity...");
                // Fails when the cells split into more than one face-connected island; the cells
                // outside the largest island become BadIndexes.
                if (!ValidateDCSubgraphs()) return _mesh;
                #endregion

                #region Experimental Face Collapse

                reporter.ReportMessage("Applying Breaklines...");
                // Returns true at once when there are no breaklines; it returns false only if
                // compaction after a breakline collapse fails.
                if (!this.ApplyBreaklines(breaklines))
                    return _mesh;

                reporter.ReportProgress(2 + 60 + 27 + 6 + 3);

                // Runs up to 8 collapse passes. GetAllCollapsibleFaces sets needAnotherPass when
                // it deferred a candidate because that candidate touched an already chosen face.
                // Each pass collapses and compacts, so deferred faces are tested again under their
                // new indexes. The loop ends when nothing is found, nothing was deferred, or the
                // pass limit is hit.
                bool needAnotherPass = true;
                int passCount = 0;
                while (needAnotherPass && passCount < 8)
                {
                    var facesToCollapse = GetAllCollapsibleFaces(ref needAnotherPass);

                    if (facesToCollapse.Count == 0)
                        break;

                    // CollapseFaces ends with SqueezeNullFFP; a false result means compaction
                    // found inconsistent links, and the status is already set.
                    if (!CollapseFaces(facesToCollapse))
                        return _mesh;

                    passCount++;
                }

                // Meshes are now complete until computing mesh statistics, at which point a Virtual cell is inserted on every outer cell face.

                #endregion

                reporter.ReportMessage("Computing Cell statistics...");
                // Statistics are computed here and again inside ValidateAreaCheck, before virtual
                // cells are added.
                _mesh.GetMeshStatistics();
                reporter.ReportProgress(2 + 60 + 27 + 6 + 3 + 2);

                reporter.ReportMessage("Validating Facepoints and Cells...");
                // The area check runs before AddVirtualCells, so it sees only the cells built from
                // input points.
                if (!ValidateAreaCheck()) return _mesh;

                // Virtual cells exist only for the checks below. ValidateMinFaceLength leaves them
                // out of its bad-cell list, and each has exactly one face, so none can trip the
                // 8-face limit.
                AddVirtualCells();

                #region Additional Validation
                if (!ValidateAllFacepointsSet()) return _mesh;
                if (!ValidateMinFaceLength()) return _mesh;
                if (!ValidateNumFacesPerCell()) return _mesh;
                #endregion
            }
            catch (Exception exc)
            {
                // The partially built _mesh is discarded here, unlike validation failures, which
                // return it with its bad indexes.
                return Mesh.NullMesh("Unknown Error: " + exc.Message, MeshStatus.UnknownError);
            }
            sw.Stop();

            // Reached only when every stage and check above passed.
            _mesh.MeshCompletionState = MeshStatus.Complete;
            _mesh.StatusMessage = "Success: Created in " + sw.ToString();
            return _mesh;

        }

        /// <summary>
        /// Computing and validating the mesh-tin
        /// </summary>
        /// <param name="cellCenters"></param>
        /// <param name="meshTin"></param>
        /// <returns></returns>
        private bool GetValidateMeshTIN(IList<Point> cellCenters, out Tin meshTin, Extent MBR, ProgressReporter reporter)
        {
            //Creating the TIN and saving error information (for example duplicate points are performed at this stage)
            var duplicatePoints = new List<int>();

            // Reassigns only the local parameter; the enlarged box returned by RatioMBR becomes
            // the enforced bounding box of the triangulation, and the caller's Extent is
            // untouched.
            MBR = MeshFactoryOperations.RatioMBR(cellCenters, MBR);
            // The MarkDuplicatePoints callback collects each index the triangulator reports as a
            // duplicate within the filter tolerance; those indexes later become BadIndexes.
            meshTin = new DelaunayTinFactory(new TriangulationParameters
            {
                Tolerance = _filterToleranceTIN,
                EnforcedMBR = MBR
            })
            { MarkDuplicatePoints = (pt) => { duplicatePoints.Add(pt); } }.ComputeTIN(null, null, new PointCollection(cellCenters), reporter);
            // The TIN is kept on the diagnostics object even when duplicates make validation fail.
            if (TrackDiagnostics)
                DiagnosticInfo.MeshTin = meshTin;
            
            //Mesh TIN validation
            return ValidateDuplicatePoints(meshTin, cellCenters, duplicatePoints);
            
        }
        /// <summary>
        /// Setting cell and face to mesh-tin triangles and vertices.
        /// </summary>
        /// <param name="meshTIN"></param>
        /// <param name="perimeterDevTIN"></param>
        /// <param name="bufferedPerimeterDevTIN"></param>
        /// <param name="reporter"></param>
        private void SetCellsAndFaces(Tin meshTIN, Tin perimeterDevTIN, Tin bufferedPerimeterDevTIN, SpatialIndex<int> perimeterSpatialIndex, ProgressReporter reporter)
        {
            // True if the segment meets any perimeter segment within 1e-6. Only the segments
            // returned by the spatial index for the segment's bounds are tested.
            Func<Segment, bool> isPartialPerimeterFace = (segment) =>
            {
                foreach (var perimSegIdx in perimeterSpatialIndex.GetElements(segment, true))
                    if (Perimeter.Segments[perimSegIdx].Intersects(segment, 1e-6))
                        return true;
                return false;
            };
            // Each triangle vertex not yet turned into a cell becomes one, with faces built from
            // the TIN edges around that vertex in CCW order. A cell is built only on the first
            // triangle that touches it. Progress is reported every 1000 triangles as a percentage
            // of the triangle count.
            for (var triangleIndex = 0; triangleIndex < meshTIN.Triangles.Count; triangleIndex++)
            {
                if (triangleIndex % 1000 == 0)
                    reporter.ReportProgress((int)(100 * (triangleIndex / (double)meshTIN.Triangles.Count)));

                var tdef = meshTIN.TriangleDefinition[triangleIndex];
                int[] pts = new int[] { tdef.p0, tdef.p1, tdef.p2 };
                for (var i = 0; i <= 2; i++)
                {
                    var ptIdx = pts[i];

                    // skip super-triangle points
                    ptIdx -= 8;
                    // After removing the offset of 8, a negative index means a super-triangle
                    // vertex, which never becomes a cell.
                    if (ptIdx < 0) continue;

                    // Cells already built from an earlier triangle are skipped, so each cell's
                    // face list is created exactly once.
                    if (Cells[ptIdx].IsInitialized) continue;

                    // For each triangle edge emanating from the current point, generate a pair of two things.
                    // 1. A face connecting the given cell to an adjacent cell.
                    // 2. An adjacent Cell.
                    List<Tuple<int, int, int>> triEdges = meshTIN.TriEdgeTriCCW(ptIdx + 8, triangleIndex);

                    // Faces starts as a List so that faces can be appended; it is turned into an
                    // array once the cell is complete.
                    Cell c = new Cell() { Point = new Point(meshTIN.Points[ptIdx + 8]), Faces = new List<int>() };
                    for (var edgeCount = 0; edgeCount < triEdges.Count; edgeCount++)
                    {
                        var triIdxA = triEdges[edgeCount].Item1;
                        // Each tuple is read as a triangle, the far end of the edge, and the
                        // triangle on the other side. Super-triangle neighbours give a negative
                        // index, and no face is made toward them.
                        var adjPtIdx = triEdges[edgeCount].Item2 - 8; // ignoring super-triangle points
                        var triIdxB = triEdges[edgeCount].Item3;

                        bool triAIsOutSide = false;
                        bool triBIsOutSide = false;

                        if (adjPtIdx >= 0)
                        {
                            // If the neighbour was built earlier, the face between the two cells
                            // already exists in its list. That face index is reused instead of
                            // creating a second face, so each interior face is stored once.
                            var adjCell = Cells[(int)adjPtIdx];

                            // cell/cell adjacency already set; don't duplicate
                            if (adjCell.IsInitialized)
                            {
                                // find adjacency face based on segment
                                foreach (var adjCellFaceIdx in adjCell.Faces)
                                    if (Faces[adjCellFaceIdx].IsEitherCell(ptIdx))
                                    {
                                        c.Faces.Add(adjCellFaceIdx);

                                        // Need to do some testing to handle perimeter faces
                                        // generated from a fixed perimeter and not by convex hull
                                        var nextAdjFaceIdx = adjCell.NextCWFaceByGlobalIndex(adjCellFaceIdx);
                                        // The neighbour's next CW face after the shared one is
                                        // checked: if it has a cell on its other side, nothing
                                        // more is added. Otherwise a partial face with only cellA
                                        // set is appended after the shared face to stand for the
                                        // perimeter stretch.
                                        if (Faces[nextAdjFaceIdx].OtherCell((int)adjPtIdx) != -1)
                                            break;

                                        //Handling a partial face.
                                        Face face = new Face();
                                        face.cellA = ptIdx;

                                        // The new face gets the next list index, which is what the
                                        // following line records in the cell.
                                        Faces.Add(face);
                                        c.Faces.Add(Faces.Count - 1);
                                        break;
                                    }
                            }
                            else
                            {
                                // especially since we do this for each point, and compute a face only once.
                                Face face = new Face() { cellA = ptIdx, cellB = (int)adjPtIdx };

                                // get the cell face between these two Deltri-points
                                Segment faceSegment = new Segment(meshTIN.Points[ptIdx + 8], meshTIN.Points[(int)adjPtIdx + 8]);
                                // The circumcenters of the two triangles sharing this edge are the
                                // two ends of the Voronoi edge, and so the ends of the
                                // cell-to-cell face.
                                Point cellToCellPoint = meshTIN.Triangle[(int)triIdxA].CircumCircleCenter();
                                Point cellToCellAdjCellPoint = meshTIN.Triangle[(int)triIdxB].CircumCircleCenter();

                                // Determining if the point in question or it's face-adjacent point lies within the perimeter.
# pragma warning disable CS8604 // Possible null reference argument.
                                if (!bufferedPerimeterDevTIN.ContainsPoint(cellToCellPoint) || meshTIN.TriangleDefinition[(int)triIdxA].IsDeleted) triAIsOutSide = true;
                                if (!bufferedPerimeterDevTIN.ContainsPoint(cellToCellAdjCellPoint) || meshTIN.TriangleDefinition[(int)triIdxB].IsDeleted) triBIsOutSide = true;
# pragma warning restore CS8604 // Possible null reference argument.

                                // When both circumcenters lie inside and are closer than 5% of the
                                // cell-to-cell distance, no face is made. For example, cells 100
                                // apart with circumcenters 4 apart give 4 < 5, so those cells are
                                // not linked through this edge.
                                double tolerance = faceSegment.Length * 0.05;
                                if (cellToCellPoint.DistanceTo(cellToCellAdjCellPoint) < tolerance && !triAIsOutSide && !triBIsOutSide) continue;
                                
                                var connectingSegment = new Segment(cellToCellPoint, cellToCellAdjCellPoint);

                                // With both circumcenters outside, the face is kept only if the
                                // segment between them crosses the perimeter; otherwise the edge
                                // lies wholly outside the area and is dropped.
                                if (triAIsOutSide && triBIsOutSide)
                                {
                                    if (!isPartialPerimeterFace(connectingSegment)) continue;
                                }
                                
                                //Set the new face.
                                Faces.Add(face);
                                c.Faces.Add(Faces.Count - 1);

                                // When only the second triangle lies outside, a boundary face
                                // holding only cellA follows the shared face, so the cell's list
                                // runs on around the perimeter.
                                if (triBIsOutSide)
                                {
                                    Face partialFace = new Face();
                                    partialFace.cellA = ptIdx;
                                    Faces.Add(partialFace);
                                    c.Faces.Add(Faces.Count - 1);
                                }
                            }
                        }
                    }
# pragma warning disable CS8602 // Dereference of a possibly null reference.
                    // The finished list is stored as an array. CollapseFace turns it back into a
                    // List before removing entries, and InsertBoundaryFacePointaintainIndexing
                    // rebuilds it when inserting.
                    c.Faces = c.Faces.ToArray();
# pragma warning restore CS8602 // Dereference of a possibly null reference.
                    // The cell is stored at its TIN point index minus 8.
                    Cells[ptIdx] = c;
                }
            }
        }

        /// <summary>
        /// Creates FacePoints and connects Faces to FacePoints.
        /// </summary>
        /// <param name="perimeterSpatialIndex"></param>
        /// <param name="perimDevTin"></param>
        /// <returns></returns>
        private bool SetFacepoints(SpatialIndex<int> perimeterSpatialIndex, Tin perimDevTin)
        {
            // Maps a boundary face index to the perimeter projection made at its first end. When
            // the traversal reaches the same face from its other end, the perimeter points between
            // the two projections become that face's InternalPoints and the entry is removed.
            Dictionary<int, PointOnPolyline> boundaryFaceInternalPointsMap = new Dictionary<int, PointOnPolyline>();

            // Boundary faces shorter than the minimum or longer than the maximum length; they are
            // collapsed only if no errors were collected.
            List<int> indicesToCollapse = new List<int>();
            // Collects cell indexes that show a connectivity problem; any entry makes the whole
            // step fail in ValidatePerimeterErrors. It may contain -1 and duplicates, which that
            // method removes.
            List<int> badIndexes = new List<int>();

            var minFaceLength = MeshFactoryOperations.MinAllowedFaceLength();
            // For example, a perimeter 1000 long lists boundary faces longer than 600 for
            // collapse.
            var maxAllowedFaceLength = Perimeter.ComputeLength() * 0.6;  //arbitrarily chosen

            // Set only just before an early return, so FatalPerimeterError is already raised
            // whenever it is true.
            bool stopBeingNice = false;

            for (var cellIdx = 0; cellIdx < Cells.Length; cellIdx++)
            {
                var c = Cells[cellIdx];
                // Each facepoint is the corner shared by a ring of faces. Every face that still
                // lacks an FPPrev on this cell's side starts a new facepoint, which is then spread
                // to every face around that corner.
                for (var faceIdx = 0; faceIdx < c.Faces.Count; faceIdx++)
                {
                    //don't create a facepoint if one exists already.
                    if (Faces[c.Faces[faceIdx]].GetFPPrev(cellIdx) != -1)
                        continue;

                    #region Creating FacePoints

                    // Returns the circumcenter of three cells or a perimeter projection. It
                    // returns an undefined point when the face and the next CW face lead to the
                    // same neighbour, and that neighbour is then added to badIndexes.
                    Point FPPrev = ComputeFPPrev(cellIdx, faceIdx, Perimeter, out PointOnPolyline pointOnPolyline, out bool isBoundaryFace, badIndexes);
                    if (FPPrev.IsUndefined()) continue;

                    FacePoint fp = new FacePoint(FPPrev);
                    var fpfaces = new List<int>();
                    fp.Faces = fpfaces;
                    FacePoints.Add(fp);

                    // The new facepoint is the last entry, so its index is Count - 1 until
                    // something else is appended.
                    int fpIndex = FacePoints.Count - 1;
                    
                    //
                    // Forward face traversal 
                    //
                    int currentCellIdx = cellIdx; 
                    Cell currentCell = Cells[cellIdx];
                    int currentFaceIdx = c.Faces[faceIdx];
                    Face currentFace = Faces[currentFaceIdx];

                    //setup
                    currentFace.SetFPPrev(currentCellIdx, fpIndex);
                    fpfaces.Add(currentFaceIdx);

                    // Set only when the forward walk ends on a boundary face instead of closing
                    // its ring; only then is a backward walk needed to reach the remaining faces
                    // of the fan.
                    bool facesWereInternal = false;
                    // Find any adjacency that was already set, or all the faces that need to be set.
                    while (true)
                    {
                        // A face with no cell on the other side is a boundary face, and the
                        // forward walk stops here. If the facepoint was not a perimeter
                        // projection, reaching the boundary is an inconsistency and the start cell
                        // is flagged.
                        if (currentFace.OtherCell(currentCellIdx) == -1)
                        {
                            if (!isBoundaryFace)
                                badIndexes.Add(cellIdx);

                            // The face was met before from its other end, so both perimeter
                            // projections are now known and the stretch between them can be filled
                            // in.
                            if (boundaryFaceInternalPointsMap.ContainsKey(currentFaceIdx))
                            {
                                var otherPoint = boundaryFaceInternalPointsMap[currentFaceIdx];
                                // Without both projections the perimeter stretch cannot be found.
                                // The flag is raised and the method returns whatever
                                // ValidatePerimeterErrors makes of the indexes collected so far.
                                if (pointOnPolyline.IsNull() || otherPoint.IsNull())
                                {
                                    stopBeingNice = true;
                                    FatalPerimeterError = true;
                                    return ValidatePerimeterErrors(badIndexes);
                                }
                                // Here the two perimeter points are passed as (this facepoint,
                                // earlier facepoint); the backward walk passes them the other way
                                // round.
                                var pointsToJoin = Perimeter.PointsBetweenExclusive(pointOnPolyline, otherPoint);
                                boundaryFaceInternalPointsMap.Remove(currentFaceIdx);
                                currentFace.InternalPoints = pointsToJoin.Points.ToList();

                                // Measured after InternalPoints is set, so the length follows the
                                // perimeter path.
                                var facelength = _mesh.FaceSegment(currentFaceIdx).Length;
                                if (facelength < minFaceLength)
                                    indicesToCollapse.Add(currentFaceIdx);
                                else if (facelength > maxAllowedFaceLength)
                                    indicesToCollapse.Add(currentFaceIdx);

                                currentFace.SetFPPrev(currentCellIdx, fpIndex);
                            }
                            else 
                            {
                                // First end of this boundary face: store the projection until the
                                // walk reaches the face's other end.
                                boundaryFaceInternalPointsMap.Add(currentFaceIdx, pointOnPolyline);
                                currentFace.SetFPPrev(currentCellIdx, fpIndex);
                            }

                            facesWereInternal = true;

                            // The boundary face is placed at the front of the fan list. Faces
                            // found on the forward walk are also pushed to the front, so the list
                            // ends up in reverse visiting order, with backward-walk faces appended
                            // at the end.
                            if (!fpfaces.Contains(currentFaceIdx))
                                AddBeginning(fpfaces, currentFaceIdx);
                            // Each edit to currentFace is followed by writing it back into Faces
                            // before the walk moves on.
                            Faces[currentFaceIdx] = currentFace;
                            break;
                        }
                        else
                        {
                            // Cross the current face into the cell on its other side.
                            currentCellIdx = currentFace.OtherCell(currentCellIdx);
                            currentCell = Cells[currentCellIdx];
                            Faces[currentFaceIdx] = currentFace;

                            // In the new cell, the next CCW face after the one just crossed shares
                            // the same corner.
                            currentFaceIdx = currentCell.NextCCWFaceByGlobalIndex(currentFaceIdx);
                            currentFace = Faces[currentFaceIdx];
                            var fpAdjIndex = currentFace.GetFPPrev(currentCellIdx);
                            // Finding this facepoint again means the ring around an interior
                            // corner is closed. Finding a different facepoint means two facepoints
                            // claim one corner, and an exception is thrown.
                            if (fpAdjIndex == fpIndex)
                                break;
                            else if (fpAdjIndex != -1)
                                throw new Exception("Something went wrong here.");

                            //continue with the traversal
                            currentFace.SetFPPrev(currentCellIdx, fpIndex);

                            AddBeginning(fpfaces, currentFaceIdx);
                            Faces[currentFaceIdx] = currentFace;
                        }
                    }

                    //
                    // Backward face traversal 
                    //
                    //we do not allow multiple UNCONNECTED faces to have the same facepoint.
                    if (facesWereInternal)
                    {
                        // The backward walk starts at the start cell's next CW face after the
                        // starting face. It sets FPNext and turns CW, so it covers the part of the
                        // fan on the other side of the start face until it too hits the boundary.
                        currentCellIdx = cellIdx;
                        currentCell = Cells[cellIdx];
                        currentFaceIdx = currentCell.NextCWFaceByLocalIndex(faceIdx);
                        currentFace = Faces[currentFaceIdx];

                        //setup
                        currentFace.SetFPNext(currentCellIdx, fpIndex);
                        fpfaces.Add(currentFaceIdx);

                        Faces[currentFaceIdx] = currentFace;
                        while (true)
                        {
                            // A boundary face on the backward side handles the stored projections
                            // as in the forward walk, but sets FPNext.
                            if (currentFace.OtherCell(currentCellIdx) == -1)
                            {
                                if (!isBoundaryFace)
                                    badIndexes.Add(cellIdx);

                                if (boundaryFaceInternalPointsMap.ContainsKey(currentFaceIdx))
                                {
                                    var otherPoint = boundaryFaceInternalPointsMap[currentFaceIdx];
                                    if (pointOnPolyline.IsNull() || otherPoint.IsNull())
                                    {
                                        stopBeingNice = true;
                                        FatalPerimeterError = true;
                                        return ValidatePerimeterErrors(badIndexes);
                                    }
                                    // The argument order is reversed relative to the forward walk.
                                    var pointsToJoin = Perimeter.PointsBetweenExclusive(otherPoint, pointOnPolyline);
                                    boundaryFaceInternalPointsMap.Remove(currentFaceIdx);
                                    currentFace.InternalPoints = pointsToJoin.Points.ToList();

                                    var facelength = _mesh.FaceSegment(currentFaceIdx).Length;
                                    if (facelength < minFaceLength)
                                        indicesToCollapse.Add(currentFaceIdx);
                                    else if (facelength > maxAllowedFaceLength)
                                        indicesToCollapse.Add(currentFaceIdx);

                                    currentFace.SetFPNext(currentCellIdx, fpIndex);
                                }
                                else
                                {
                                    boundaryFaceInternalPointsMap.Add(currentFaceIdx, pointOnPolyline);
                                    currentFace.SetFPNext(currentCellIdx, fpIndex);
                                }
                                // Faces from the backward walk are appended, after the forward
                                // faces at the front of the list.
                                if (!fpfaces.Contains(currentFaceIdx))
                                    fpfaces.Add(currentFaceIdx);
                                Faces[currentFaceIdx] = currentFace;
                                break;
                            }
                            else
                            {
                                currentCellIdx = currentFace.OtherCell(currentCellIdx);
                                currentCell = Cells[currentCellIdx];

                                // Turning CW here mirrors the CCW step of the forward walk.
                                currentFaceIdx = currentCell.NextCWFaceByGlobalIndex(currentFaceIdx);
                                currentFace = Faces[currentFaceIdx];
                                var fpAdjIndex = currentFace.GetFPNext(currentCellIdx);
                                if (fpAdjIndex == fpIndex)
                                    break;
                                else if (fpAdjIndex != -1)
                                    throw new Exception("Something went wrong here.");

                                //continue with the traversal
                                currentFace.SetFPNext(currentCellIdx, fpIndex);
                                Faces[currentFaceIdx] = currentFace;
                                fpfaces.Add(currentFaceIdx);
                            }
                        }
                    }
                    #endregion
                }
            }

            //Handling facepoints on the perimeter that aren't connected to exactly two perimeter faces. 
            for (int iFP = 0; iFP < FacePointCount; iFP++)
            {
                // Only perimeter facepoints are checked here. One with exactly three faces passes;
                // any other count, such as 2 or 4, flags both cells of each of its faces. A cellB
                // of -1 is removed later in ValidatePerimeterErrors.
                if (!_mesh.FacePointIsPerimeter(iFP)) continue;
                var fp = FacePoints[iFP];
                if (fp.Faces.Count == 3) continue;
                foreach (var iFace in fp.Faces)
                {
                    // Both cells of each face are flagged; a -1 for a missing cell is removed
                    // later in ValidatePerimeterErrors.
                    badIndexes.Add(Faces[iFace].cellA);
                    badIndexes.Add(Faces[iFace].cellB);
                }
            }

            // Collapsing renumbers faces through SqueezeNullFFP, so it is done only when no errors
            // were found. A failure returns false with the status set by ValidateSqueezeErrors.
            if (badIndexes.Count == 0)
            {
                if (!CollapseFaces(indicesToCollapse))
                    return false;
            }

            //Inspect for any faces that may contain "internal points" that form simple polygons (cells) that self-intersect.
            //This can happen if the internal points of a face form a shape that 'comes to a point'
            Func<Segment, bool> matchesPerimeterExactly = (segment) =>
            {
                var length = segment.Length;
                // The segment is rescaled with the ratios tolerance/length and (length −
                // tolerance)/length. For example, length 10 and tolerance 0.1 give 0.01 and 0.99.
                // The result is then tested against nearby perimeter segments within 1e-6.
                double offset = (length - _filterToleranceTIN) / length;
                segment = segment.Scale(_filterToleranceTIN / length, offset);
                foreach (var perimSegIdx in perimeterSpatialIndex.GetElements(segment, true))
                    if (Perimeter.Segments[perimSegIdx].Intersects(segment, 1e-6))
                        return true;
                return false;
            };

            // Interior faces that meet the perimeter may pass outside the area between crossings.
            // Those stretches are replaced by the perimeter vertices they cut across, stored as
            // InternalPoints.
            for (int iFace = 0; iFace < Faces.Count; iFace++)
            {
                if (_mesh.FaceIsPerimeter(iFace)) continue;
                var segment = _mesh.FaceSegment(iFace);
                if (!matchesPerimeterExactly(segment)) continue;

                List<LineIntersection> perimeterIntersections = Perimeter.GetAllIntersections(segment).ToList();
                // A single crossing cannot enclose an outside stretch, so at least two are needed.
                if (perimeterIntersections.Count <= 1) continue;

                // travelDirection is +1 or -1 along the perimeter's segment numbering. It is taken
                // from three crossings when available, otherwise from the shorter arc between two.
                int travelDirection;
                if (perimeterIntersections.Count > 2)
                    travelDirection = Perimeter.GetTravelDirection(perimeterIntersections[0].AIntersection, perimeterIntersections[1].AIntersection, perimeterIntersections[2].AIntersection);
                else if (perimeterIntersections.Count == 2)
                    travelDirection = Perimeter.GetTravelDirectionShortestArc(perimeterIntersections[0].AIntersection, perimeterIntersections[1].AIntersection);
                else continue;

                // Created once per face and not cleared between pairs of crossings.
                List<Point> validIntersections = new List<Point>();
                // A pair of consecutive crossings whose midpoint lies outside the perimeter TIN
                // marks a stretch where the face leaves the area.
                for (int idxA = 0; idxA < perimeterIntersections.Count - 1; idxA++)
                {
                    var pA = perimeterIntersections[idxA];
                    var pB = perimeterIntersections[idxA + 1];
                    var theSegment = new Segment(pA.Point, pB.Point);
                    var segmentMidpoint = theSegment.Midpoint();
                    if (!perimDevTin.ContainsPoint(segmentMidpoint))
                    {
                        validIntersections.Add(pA.Point);
                        var start = pA.AIntersection.SegmentIndex;
                        // Going forward from segment 3 to segment 6, end is 5, and the loop adds
                        // the B end of segments 3, 4 and 5. Going backward from 6 to 3, end is 4,
                        // and it adds the A end of segments 6, 5 and 4. In both cases these are
                        // the perimeter vertices between the two crossings.
                        var end = pB.AIntersection.SegmentIndex - travelDirection;

                        for (int iPer = start; (iPer - end) * travelDirection <= 0; iPer += travelDirection)
                            if (travelDirection == 1)
                                validIntersections.Add(Perimeter.Segments[iPer].B);
                            else
                                validIntersections.Add(Perimeter.Segments[iPer].A);

                        validIntersections.Add(pB.Point);

                        var face = Faces[iFace];
                        // The first stretch found sets the face's points; later stretches are
                        // appended to the existing list.
                        if (face.InternalPoints == null)
                        {
                            face.InternalPoints = validIntersections.ToList();
                            Faces[iFace] = face;
                        }
                        else
                            face.InternalPoints.AddRange(validIntersections);
                    }
                }
            }

            // check if adjacent faces share an internal point.
            for (int iCell = 0; iCell < Cells.Length; iCell++)
            {
                // For each cell, any point appearing twice across its faces' internal point lists
                // flags the cell, since its polygon would then touch itself. The bag is made fresh
                // for every cell.
                var cell = Cells[iCell];
                HashSet<Point> bag = new HashSet<Point>();
                for (var iFace = 0; iFace < cell.Faces.Count; iFace++)
                {
                    Face face = Faces[cell.Faces[iFace]];
                    if (face.InternalPoints.IsNullOrEmpty())
                        continue;
                    else
                    {
                        if (bag == null)
                            bag = new HashSet<Point>();
                        bool noGood = false;
                        for (var iPoint = 0; iPoint <= face.InternalPoints.Count - 1; iPoint++)
                        {
                            var pt = face.InternalPoints[iPoint];
                            if (bag.Contains(pt))
                            {
                                noGood = true;
                                break;
                            }
                            else
                                bag.Add(pt);
                        }
                        // One repeated point is enough to flag the cell, so the scan moves on to
                        // the next cell.
                        if (noGood)
                        {
                            badIndexes.Add(iCell);
                            break;
                        }
                    }
                }
            }

            // Raises the fatal flag again when an early exit had set stopBeingNice.
            if (stopBeingNice)
                FatalPerimeterError = true;

            // Any collected index, including those from the final internal-point check, fails the
            // whole facepoint step here.
            return ValidatePerimeterErrors(badIndexes);
        }

        /// <summary>
        /// internal point insertions for any cell that has a perimeter face.
        /// </summary>
        private void InternalFacepointInsertions()
        {
            // Every perimeter cell is split repeatedly along its perimeter faces until a split no
            // longer adds enough area.
            for (var cIdx = 0; cIdx < Cells.Length; cIdx++)
            {
                // AddVirtualCells appends virtual cells after all real cells, so the first virtual
                // cell ends the scan.
                if (_mesh.CellIsVirtual(cIdx))
                    break;
                // The cell's polygon area is computed once and then compared, inside
                // SplitExternalCellMaintainIndexing, with the area of the polygon through its
                // facepoints alone; each split changes only the latter.
                if (_mesh.CellIsPerimeter(cIdx))
                {
                    double cellTrueArea = _mesh.CellPolygonArea(cIdx);

                    // Sometimes inserting a point will not do anything, so we need to continue doing the work, in case 
                    // inserting another point will do something.
                    do { } while (SplitExternalCellMaintainIndexing(cIdx, cellTrueArea)) ;
                }
            }
        }

        /// <summary>
        /// Tries one split: it picks the perimeter-face internal point that, used as a new
        /// facepoint, gives the largest polygon area, and returns true only when that point was
        /// inserted. A true result makes the caller try again.
        /// </summary>
        private bool SplitExternalCellMaintainIndexing(int cIdx, double cellTrueArea)
        {
            var fpIndices = _mesh.CellFacePoints(cIdx);
            // Cells with 8 or more facepoints are left alone. Each split adds a facepoint, so this
            // also bounds the caller's loop.
            if (fpIndices.Count >= 8) return false; // We can't do anything with this anyway

            var pointsForStep3 = fpIndices.Select(fpIdx => FacePoints[fpIdx].Point).ToList();
            Polygon planningPolygon = new Polygon(pointsForStep3);
            double cellArea = planningPolygon.ComputeArea();
            if (cellArea < 0) cellArea *= -1;
            // Zero area becomes Double.Epsilon so the ratio below never divides by zero. The
            // following check needs the full area to be at least 1.2 times this; for example, 130
            // against 100 passes and 110 does not.
            if (cellArea == 0) cellArea = Double.Epsilon;

            // Check to see if we can result in a substantial area change here
            // This can be because the areas are currently small
            // Or because they are positive and negative right over top of each other.
            if (cellTrueArea / cellArea < 1.2) return false;

            Cell c = Cells[cIdx];

            //What's the best cell we can split?
            int bestFaceIdx = -1;
            // bestFaceIdx stays -1 and best stays at double.MinValue when no perimeter face has
            // internal points.
            int bestFacePointIntIdx = -1;
            double best = double.MinValue;
            foreach (int fIdx in c.Faces)
            {
                // Only perimeter faces can carry perimeter vertices to insert.
                if(!_mesh.FaceIsPerimeter(fIdx)) continue;

                var face = Faces[fIdx];
                if (face.InternalPoints.IsNullOrEmpty()) continue;

                // A placeholder goes into the facepoint order where the face's FPNext sits, and
                // each internal point is tried in that slot to measure the polygon area it would
                // give.
                var fpNextIdx = fpIndices.IndexOf(face.GetFPNext(cIdx));
                pointsForStep3.Insert(fpNextIdx, new Point());
                for (int iInt = 0; iInt <= face.InternalPoints.Count - 1; iInt++)
                {
                    // Create a modified polygon
                    pointsForStep3[fpNextIdx] = face.InternalPoints[iInt];
                    // The polygon is rebuilt for each candidate because pointsForStep3 changes in
                    // place.
                    Polygon tempPoly = new Polygon(pointsForStep3);

                    // Compute the modified area
                    var tempArea = Math.Abs(tempPoly.Area);

                    // keep track of best best
                    if (tempArea > best)
                    {
                        bestFaceIdx = fIdx;
                        bestFacePointIntIdx = iInt;
                        best = tempArea;
                    }
                }
                // Removing the placeholder restores the list before the next face is tried.
                pointsForStep3.RemoveAt(fpNextIdx);
            }

            // The insertion has to increase the cell area by at least 20%.
            if (1.2 > best / cellArea)
                return false; 
            // Before this, the best area must be at least 1.2 times the facepoint polygon area,
            // for example 120 when that area is 100. With no candidate, best is double.MinValue,
            // and the ratio check already returned false.
            if(bestFaceIdx != -1)
            {
                InsertBoundaryFacePointaintainIndexing(bestFaceIdx, cIdx, bestFacePointIntIdx);
                return true;
            }
            return false;
        }

        /// <summary>
        /// Splits the perimeter face at InternalPoints[k]. The original face keeps its FPPrev end
        /// and the points before k; a new face runs from the new facepoint to the old FPNext with
        /// the points after k. The new face and facepoint are only appended, so no existing index
        /// changes.
        /// </summary>
        private void InsertBoundaryFacePointaintainIndexing(int fIdx, int cIdx, int faceInternalPtIdx)
        {
            #region Face setup
            var tFace = Faces[fIdx];
            var tCell = Cells[cIdx];

            Face faceA = new Face(tFace.cellA, tFace.cellB);
            
            // FacePoints.Count is the index the new facepoint will get when it is added further
            // down; nothing is added to FacePoints in between.
            faceA.SetFPPrev(cIdx, FacePoints.Count);
            int fpIdx = tFace.GetFPNext(cIdx);
            faceA.SetFPNext(cIdx, fpIdx);

            FacePoint fp = FacePoints[fpIdx];
            var fpIndx = fp.Faces.IndexOf(fIdx);
            // Faces.Count is the index faceA receives a few lines later, so the old FPNext
            // facepoint now points at faceA instead of the split face.
            fp.Faces[fpIndx] = Faces.Count;

            // For example, with 4 internal points and k = 1, faceA takes points 2 and 3, and the
            // original keeps point 0. With k = 3, the last point, faceA gets none.
            if (faceInternalPtIdx < tFace.InternalPoints.Count - 1)
                faceA.InternalPoints = new List<Point>(tFace.InternalPoints.GetRange(faceInternalPtIdx + 1, tFace.InternalPoints.Count - faceInternalPtIdx - 1));

            Faces.Add(faceA);
            #endregion

            Point intPt = tFace.InternalPoints[faceInternalPtIdx];
            FacePoint newFacePoint = new FacePoint(intPt);
            // The new facepoint joins exactly the two halves of the split face.
            newFacePoint.Faces = new int[] { Faces.Count - 1, fIdx };
            FacePoints.Add(newFacePoint);

            // The original face now ends at the new facepoint, and the points from k onward leave
            // its list; none remain when k is 0.
            tFace.SetFPNext(cIdx, FacePoints.Count - 1);
            if (faceInternalPtIdx > 0)
                tFace.InternalPoints = new List<Point>(tFace.InternalPoints.GetRange(0, faceInternalPtIdx));
            else tFace.InternalPoints = null;
            Faces[fIdx] = tFace;

            // faceA goes right after the split face in the cell's list, so the cell's face order
            // around its polygon is kept. Only this cell changes, since the face was chosen among
            // its perimeter faces.
            int fIdIdx = tCell.Faces.IndexOf(fIdx);
            List<int> tempListFaceIndices = tCell.Faces.ToList();
            tempListFaceIndices.Insert(fIdIdx + 1, Faces.Count - 1);
            tCell.Faces = tempListFaceIndices.ToArray();
            Cells[cIdx] = tCell;
        }

        /// <summary>
        /// Adds one virutal cell for each outward facing cell face
        /// </summary>
        private void AddVirtualCells()
        {
            // Each face with cellB == -1 gets one virtual cell with that single face. The virtual
            // cell sits at the midpoint of the straight face, or halfway along the path through
            // its internal points.
            List<Cell> newCells = new List<Cell>();
            for (var i = 0; i < Faces.Count; i++)
            {
                Face f = Faces[i];
                if (f.cellB == -1)//only way to find boundary-cell-to-boundary-cell connecting is by checking all faces.
                {
                    Point pt;
                    if (f.InternalPoints == null || f.InternalPoints.Count == 0)
                    {
                        FacePoint fpa = FacePoints[f.fpA];
                        FacePoint fpb = FacePoints[f.fpB];
                        pt = fpa.Point.Midpoint(fpb.Point);
                    }
                    else
                    {
                        Polyline pointsAlongFace = new Polyline()
                        {
                            FacePoints[f.fpA].Point
                        };
                        pointsAlongFace.AddRange(f.InternalPoints);
                        pointsAlongFace.Add(FacePoints[f.fpB].Point);

                        // The fraction 0.5 gives the point halfway along the face's full length,
                        // internal points included.
                        pt = pointsAlongFace.PointAtFraction(.5f).Point;
                    }
                    Cell cell = new Cell(pt);
                    cell.Faces = new int[] { i };
                    newCells.Add(cell);
                }
            }
            //Array & local list are indexed the same from this point-forward.

            int originalLength = CellCount;
            var oldCells = Cells;
            Cells = new Cell[(originalLength + newCells.Count)];
            if(oldCells != null)
                Array.Copy(oldCells, Cells, Math.Min(originalLength + newCells.Count, oldCells.Length));

            // Position ic - originalLength in newCells matches slot ic in the array.
            for (int ic = originalLength; ic < Cells.Length; ic++)
            {
                Cells[ic] = newCells[ic - originalLength];

                //Connect to virtual side cell
                Faces[Cells[ic].Faces[0]].cellB = ic;
            }
        }

        /// <summary>
        /// Adds newElement to front. Moves other elements down a seat.
        /// </summary>
        /// <param name="list"></param>
        /// <param name="newElement"></param>
        private void AddBeginning(List<int> list, int newElement)
        {
            // Copies the whole list on each call, so the cost grows with the list length.
            var l = new List<int>();
            l.AddRange(list);
            list.Clear();
            list.Add(newElement);
            list.AddRange(l);
        }

        /// <summary>
        /// Used when traversing cells to get the face-connection. (Previous edge to our cw edge)
        /// Compute-wise, would rather have them both to not do the polygon-face-creation twice.        
        /// </summary>
        /// <param name="cellIdx"></param>
        /// <param name="localFaceIdx"></param>
        /// <returns></returns>
        private Point ComputeFPPrev(int cellIdx, int localFaceIdx, Polygon ccwPerimeter, out PointOnPolyline ptOnPoly, out bool isPoP, List<int> badPoints)
        {
            // Finds the corner between face localFaceIdx and the cell's next CW face by looking at
            // the cell across each of them.
            Cell c = Cells[cellIdx];
            // -1 here means the face itself is a boundary face.
            var adjCellLocalFaceIdx = Faces[c.Faces[localFaceIdx]].OtherCell(cellIdx);
            var testCell2TwoAwayIdx = c.NextCWFaceByLocalIndex(localFaceIdx);
            var twoAwayCell = Faces[testCell2TwoAwayIdx].OtherCell(cellIdx);

            // Stays the null value unless one of the perimeter cases below runs.
            ptOnPoly = PointOnPolyline.NullPointOnPolyline;
            //Handle the perimeter cases
            if (adjCellLocalFaceIdx == -1)
            {
                // Both faces on the boundary leave no neighbour to project from, so an exception
                // is thrown.
                if (twoAwayCell == -1) throw new InvalidOperationException("Face has no adjacent cell on either side.");
                var adjcell = Cells[twoAwayCell];
                Segment seg = new Segment(new Point(c.Point), new Point(adjcell.Point));
                // Projects from the midpoint between this cell and the CW neighbour along the
                // right-hand perpendicular of that segment.
                ptOnPoly = Project(seg, ccwPerimeter, true);
                isPoP = true;
                return new Point(ptOnPoly.Point);

            }
            var adjCell = Cells[adjCellLocalFaceIdx];
            if (twoAwayCell == -1)
            {
                Segment seg = new Segment(c.Point, adjCell.Point);
                // When the CW face is the boundary one, the projection starts between this cell
                // and the face's neighbour and uses the opposite perpendicular.
                ptOnPoly = Project(seg, ccwPerimeter, false);
                isPoP = true;
                return new Point(ptOnPoly.Point);
            }

            // Both faces leading to the same neighbour give no three-cell corner, so that
            // neighbour is flagged and no facepoint is made.
            if (adjCellLocalFaceIdx == twoAwayCell)
            {
                isPoP = false;
                badPoints.Add(adjCellLocalFaceIdx);
                return Point.NullPoint;
            }
            isPoP = false;

            var twoAwayCelll = Cells[twoAwayCell];
            // The center of the circle through the three cell centers is the Voronoi corner shared
            // by the two faces.
            return Circle.ComputeCenter(c.Point, adjCell.Point, twoAwayCelll.Point);
        }

        private PointOnPolyline Project(Segment seg, Polygon ccwperimeter, bool useRHR)
        {
            Vector v;
            if (useRHR)
                v = seg.PerpendicularUnitVector();
            else
                v = seg.PerpendicularUnitVector().Negate();
            // Passes the segment midpoint and the chosen unit perpendicular to
            // NearestPointOnPolyline with a tolerance of 1e-6.
            return ccwperimeter.NearestPointOnPolyline(seg.Midpoint(), v, 1e-6);
        }

        /// <summary>
        /// If we get out of the mesh generator function with an error, we still want the cells to be able 
        /// to have input points seen so that they are drawn.
        /// </summary>
        /// <param name="cellCenters"></param>
        private void PopulateCellsWithInputPoints(IList<Point> cellCenters)
        {
            // Only each cell's Point is set, so a failed mesh can still show its input locations.
            var cell = new Cell();
            //reset the list
            Cells = new Cell[cellCenters.Count];
            for (var iCell = 0; iCell < cellCenters.Count; iCell++)
            {
                cell.Point = new Point(cellCenters[iCell]);
                Cells[iCell] = cell;
            }
        }

        /// <summary>
        /// returns in the index of any points that are outside the polygon boundary.
        /// </summary>
        /// <param name="points"></param>
        /// <param name="perimeterTIN"></param>
        /// <returns></returns>
        private List<int> GetPointsOutsidePerimeter(IList<Point> points, Tin perimeterTIN)
        {
            List<int> retVal = new List<int>();
            // A point counts as outside only if the buffered containment test with the filter
            // tolerance fails; indexes are returned in input order.
            for (int i = 0; i < points.Count; i++)
                if (!perimeterTIN.ContainsPointBufferedFavorOutOfBounds(points[i], _filterToleranceTIN))
                    retVal.Add(i);
            return retVal;
        }

        /// <summary>
        /// Computes the development TIN of the perimeter.
        /// </summary>
        /// <param name="perimeter"></param>
        /// <returns></returns>
        private Tin GetPerimeterTin(Polygon perimeter)
        {
            // A fixed tolerance of 1e-6 is used, independent of the extent-based filter tolerance.
            double maxTIN_Tol = 1e-6;

            var triParams = new TriangulationParameters() { Tolerance = maxTIN_Tol };
            return DelaunayTinFactory.ComputeDevelopmentTin(perimeter, null, null, triParams);
        }
        /// <summary>
        /// Returns a CCW perimeter if Area > 0, or a CW perimeter perimeter if Area less than 0
        /// </summary>
        /// <param name="perimeter"></param>
        /// <returns></returns>
        private Polygon GetCCWPerimeter(Polygon perimeter)
        {
            // Reverses the polygon when its Area is positive and otherwise returns a clone with
            // the order unchanged.
            if (perimeter.Area > 0)
                return perimeter.CloneReversed();
            return perimeter.Clone();
        }

        #endregion
        


        #region Validation Methods 

        /// <summary>
        /// These are cheap, preliminary checks. 
        /// </summary>
        /// <param name="perim"></param>
        /// <param name="cells"></param>
        /// <returns></returns>
        private bool ValidateInput(Polygon perim, IList<Point> cells)
        {
            // Rejects any perimeter whose Count is 3 or less.
            if (perim.Count <= 3)
            {
                _mesh.StatusMessage = "Need at least three points on perimeter of the 2D-area.";
                _mesh.MeshCompletionState = MeshStatus.FewerThanMinPerimeterPoints;
                return false;
            }
            // A perimeter with consecutive identical points is rejected before any geometry is
            // built.
            if (perim.HasConsecutiveIdenticalPoints(0))
            {
                //Subsequent areas of the code have trouble dealing with this problem, 
                //and not every bug has been fixed yet. Try to correct on input.
                _mesh.StatusMessage = "Polygon error - please inspect/filter your perimeter for duplicate points.";
                _mesh.MeshCompletionState = MeshStatus.PerimeterPolygonError;
                return false;
            }
            // One or zero cell centers are rejected.
            if (cells.Count <= 1)
            {
                _mesh.StatusMessage = "Need at least two cells in the 2D-area.";
                _mesh.MeshCompletionState = MeshStatus.FewerThanMinNumCells;
                return false;
            }
            return true;
        }
        
        /// <summary>
        /// Simple check to make sure all cell centers lie inside the perimeter. (These cell centers correspond to where TIN points are located and 
        ///     dictate that all cell centers must occur within the perimeter               
        /// </summary>
        /// <param name="cellCenters"></param>
        /// <param name="perimeterDevTin"></param>
        /// <returns></returns>
        private bool ValidatePointsInsidePerim(IList<Point> cellCenters, Tin perimeterDevTin)
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            var zOrderIndices = GetPointsOutsidePerimeter(cellCenters, perimeterDevTin);
            sw.Stop();
            // The count of outside points goes into the message, and their indexes become
            // BadIndexes.
            if (zOrderIndices.Count > 0)
            {
                _mesh.StatusMessage = zOrderIndices.Count.ToString() + " point(s) detected outside the perimeter of the 2D-area.";
                _mesh.MeshCompletionState = MeshStatus.PointsOutsidePerimeter;
                _mesh.BadIndexes = zOrderIndices;
                PopulateCellsWithInputPoints(cellCenters);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Makes sure there were no duplicated points on the triangulation.
        /// </summary>
        /// <param name="meshTIN"></param>
        /// <param name="cellCenters"></param>
        /// <param name="duplicatePoints"></param>
        /// <returns></returns>
        private bool ValidateDuplicatePoints(Tin meshTIN, IList<Point> cellCenters, List<int> duplicatePoints)
        {
            // A missing TIN is reported as a general error; duplicates are reported with their
            // count and indexes.
            if (meshTIN == null)
            {
                _mesh.StatusMessage = "Error creating mesh.";
                _mesh.MeshCompletionState = MeshStatus.UnknownError;
                PopulateCellsWithInputPoints(cellCenters);
                return false;
            }
            if (duplicatePoints.Count > 0)
            {
                _mesh.StatusMessage = duplicatePoints.Count.ToString() + " near-duplicate point(s) detected.";
                _mesh.MeshCompletionState = MeshStatus.DuplicatePoints;
                _mesh.BadIndexes = duplicatePoints;
                PopulateCellsWithInputPoints(cellCenters);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Cell-to-Cell connectivity and Face-to-Facepoint connectivity
        /// </summary>
        /// <param name="pointOnPerimeterErrors"></param>
        /// <returns></returns>
        private bool ValidatePerimeterErrors(List<int> pointOnPerimeterErrors)
        {
            // Removes duplicates, then the -1 that stands for a missing cell. For example, [4, -1,
            // 4, 7] becomes [4, 7], and the message reports 2 errors.
            if (pointOnPerimeterErrors.Count != 0)
            {
                pointOnPerimeterErrors = pointOnPerimeterErrors.Distinct().ToList();
                if (pointOnPerimeterErrors.Contains(-1))
                    pointOnPerimeterErrors.Remove(-1);
                _mesh.MeshCompletionState = MeshStatus.FacePerimeterConnectionError;
                _mesh.BadIndexes = pointOnPerimeterErrors;
                _mesh.StatusMessage = pointOnPerimeterErrors.Count.ToString() + " face errors detected on the perimeter of the mesh.";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Same cleanup as ValidatePerimeterErrors, but the failure is reported as a cell area
        /// error; SqueezeNullFFP uses it.
        /// </summary>
        private bool ValidateSqueezeErrors(List<int> cellErrs)
        {
            if (cellErrs.Count != 0)
            {
                cellErrs = cellErrs.Distinct().ToList();
                if (cellErrs.Contains(-1))
                    cellErrs.Remove(-1);
                _mesh.MeshCompletionState = MeshStatus.CellAreaTotalError;
                _mesh.BadIndexes = cellErrs;
                _mesh.StatusMessage = cellErrs.Count.ToString() + " cell errors detected in the mesh.";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Ensures all cells are connected to one another.
        /// </summary>
        /// <returns></returns>
        private bool ValidateDCSubgraphs()
        {
            // graph[i] holds the island number of cell i, with 0 meaning not yet reached.
            // hasPushed marks cells whose neighbours have already received their label.
            var hasPushed = new System.Collections.BitArray(Cells.Length);
            var graph = new byte[Cells.Length];
            // A byte counter limits labelling to 255 islands.
            byte curIsland = 0;
            if (TrackDiagnostics) DiagnosticInfo.CellConnectivityGraph = graph;

            // Copies cell c's label to every cell across its faces; faces with no other cell are
            // skipped.
            Action<int> PushNeighbors = (c) =>
            {
                foreach (int fidx in Cells[c].Faces)
                {
                    var o = Faces[fidx].OtherCell(c);
                    if (o != -1)
                        graph[o] = graph[c];
                }
            };
            // Returns the first cell still without an island label, or -1 when all are labelled.
            Func<int> findnextcell = () =>
            {
                for (int i = 0; i < Cells.Length; i++)
                    if (graph[i] == 0)
                        return i;
                return -1;
            };
            // Flood fill by sweeps: each sweep spreads labels from labelled, not-yet-pushed cells,
            // and sweeps repeat until one pushes nothing new.
            Action<int> getislands = (startcell) =>
            {
                curIsland++;
                graph[startcell] = curIsland;
                bool pushedSomethingNew;
                bool pushUp = false;
                do
                {
                    pushedSomethingNew = false;
                    // Sweeps alternate between ascending and descending index order, so a label
                    // can travel across many cells in one sweep in either direction.
                    pushUp = !pushUp;
                    int start, end, step;
                    if (pushUp)
                    {
                        start = 0;
                        end = Cells.Length - 1;
                        step = 1;
                    }
                    else
                    {
                        start = Cells.Length - 1;
                        end = 0;
                        step = -1;
                    }

                    for (int i = start; i != end; i += step)
                    {
                        if (hasPushed[i] || graph[i] == 0) continue;
                        else
                        {
                            PushNeighbors(i);
                            hasPushed[i] = true;
                            pushedSomethingNew = true;
                        }
                    }
                }
                while (pushedSomethingNew);
            };

            int nextcell = findnextcell();
            // Labelling stops at 255 islands even if unlabelled cells remain.
            while (nextcell != -1 && curIsland < 255)
            {
                getislands(nextcell);
                nextcell = findnextcell();
            }

            // With more than one island, cells are grouped by label, the largest group is kept,
            // and all others become errors. For example, islands of 90, 7 and 3 cells give 10 bad
            // indexes.
            if (curIsland > 1)
            {
                Dictionary<int, List<int>> islandToCountMap = new Dictionary<int, List<int>>();
                for (int iCell = 0; iCell < Cells.Length; iCell++)
                {
                    var ci = graph[iCell];
                    if (!islandToCountMap.ContainsKey(ci))
                        islandToCountMap.Add(ci, new List<int>());
                    islandToCountMap[ci].Add(iCell);
                }
                // On equal sizes, the first label enumerated keeps the win, because the comparison
                // is strict.
                int biggestKey = -1;
                int biggestGroup = -1;
                foreach (var key in islandToCountMap.Keys)
                {
                    if (islandToCountMap[key].Count > biggestGroup)
                    {
                        biggestKey = key;
                        biggestGroup = islandToCountMap[key].Count;
                    }
                }
                List<int> errors = new List<int>();
                foreach (var key in islandToCountMap.Keys)
                    if (key != biggestKey)
                        errors.AddRange(islandToCountMap[key]);

                _mesh.BadIndexes = errors;
                _mesh.MeshCompletionState = MeshStatus.DisconnectedGraphs;
                _mesh.StatusMessage = errors.Count + " cell(s) are not connected to the mesh.";
                return false;
            }
            return true;
        }
        
        /// <summary>
        /// Triggers a mesh statistics calculations and validation that the total area of 
        /// the cells equals the area of the perimeter.  Attempts to find the "bad" cell that 
        /// is responsible for the error.
        /// </summary>
        /// <returns></returns>
        private bool ValidateAreaCheck()
        {
            //FYI: CellPolygons is updated in GetMeshStatistics() 
            var stats = _mesh.GetMeshStatistics();
            
            // The absolute value makes the check independent of the perimeter's orientation.
            double perimArea = Math.Abs(Perimeter.Area);

            double ratio = stats.CellsTotalArea / perimArea;
            // For example, a perimeter area of 1,000,000 allows the cell total to differ by at
            // most 1.
            if (Math.Abs(1 - ratio) > 1e-6)
            {
                _mesh.MeshCompletionState = MeshStatus.CellAreaTotalError;
                // A cell larger than 1% of the perimeter area is named as the likely culprit;
                // otherwise no index is given.
                if (stats.CellMaximumArea > 0.01 * perimArea)
                {
                    _mesh.BadIndexes = new List<int>(new int[] { stats.CellMaximumAreaIndex });
                    _mesh.StatusMessage = "Total area from all cells does not match the perimeter area. " +
                    "Possible face errors on the perimeter of the mesh. Cell " + stats.CellMaximumAreaIndex + " is potentially bad.";
                }
                else
                {
                    _mesh.BadIndexes = new List<int>();
                    _mesh.StatusMessage = "Total area from all cells does not match the perimeter area. " +
                    "Possible face errors on the perimeter of the mesh.";
                }
                return false;
            }

            // Runs only after the total matches, so a negative cell is reported even when the
            // areas add up.
            if (stats.CellMinimumArea < 0)
            {
                _mesh.MeshCompletionState = MeshStatus.CellAreaTotalError;
                _mesh.BadIndexes = new List<int>(new int[] { stats.CellMinimumAreaIndex });
                _mesh.StatusMessage = "Some cells have negative area. " +
                "Possible face errors on the perimeter of the mesh. Cell " + stats.CellMinimumAreaIndex + " is bad.";
                return false;
            }
            return true;
        }

        /// <summary>
        /// Validates that the geometry along the edge of each cell polygon is not below a certain (conservative) minimum length parameter.
        /// </summary>
        /// <returns></returns>
        private bool ValidateMinFaceLength()
        {
            HashSet<int> badcells = new HashSet<int>();

            //Compute the minimum allowed distance between points (if faces are below this distance, they need to be collapsed by user or the Mesh engine) 
            var maxExtent = Perimeter.ComputeExtent();
            double maxDim = Math.Max(maxExtent.Width, maxExtent.Height);
            // The minimum is the smaller of 1e-3 and one millionth of the larger extent side. An
            // extent of 5000 gives 0.001, and an extent of 200 gives 0.0002.
            var minFaceLength = (float)Math.Min(1E-3, maxDim / (double)1E6);

            for (int iFace = 0; iFace < Faces.Count; iFace++)
            {
                var f = _mesh.FaceSegment(iFace);
                if (f.Length < minFaceLength)
                {
                    var face = Faces[iFace];
                    // Missing cells and virtual cells are left out, and the set removes repeats
                    // when a cell has several short faces.
                    if (face.cellA != -1 && !_mesh.CellIsVirtual(face.cellA)) badcells.Add(face.cellA);
                    if (face.cellB != -1 && !_mesh.CellIsVirtual(face.cellB)) badcells.Add(face.cellB);
                }
            }

            if (badcells.Count > 0)
            {
                _mesh.MeshCompletionState = MeshStatus.MinFaceLenError;
                _mesh.StatusMessage = "Some faces were below the minimum-length constraints. (" + minFaceLength + SharedData.ShortLengthUnits + ")";
                _mesh.BadIndexes = badcells.ToList();
                return false;
            }
            return true;
        }
        
        /// <summary>
        /// Make sure all FacePoints were set.
        /// </summary>
        /// <returns></returns>
        private bool ValidateAllFacepointsSet()
        {
            foreach (var face in Faces)
            {
                // A -1 at either end fails the mesh without recording bad indexes.
                if (face.fpB == -1 || face.fpA == -1)
                {
                    _mesh.MeshCompletionState = MeshStatus.UnknownError;
                    _mesh.StatusMessage = "Unknown Error: Some facepoints were not set correctly.";
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Checks that there are no more than 8 faces per cell.
        /// ATM, a mesh solver is NOT yet available to handle >8 faces per cell (that may exist in the future).
        /// </summary>
        /// <returns></returns>
        private bool ValidateNumFacesPerCell()
        {
            List<int> badIndices = new List<int>();
            // Runs after virtual cells are added; each has exactly one face, so only real cells
            // can exceed 8.
            for (int i = 0; i < Cells.Length; i++)
                if (Cells[i].Faces.Count > 8)
                    badIndices.Add(i);

            if (badIndices.Count > 0)
            {
                _mesh.BadIndexes = badIndices;
                _mesh.MeshCompletionState = MeshStatus.MaxFacesPerCellExceeded;
                _mesh.StatusMessage = badIndices.Count + " cell(s) with more than 8 sides.";
                return false;
            }

            return true;
        }
        
        /// <summary>
        /// Checks the area, face connectivity and self-intersection of a single cell.
        /// </summary>
        /// <param name="cidx"></param>
        /// <returns></returns>
        private bool ValidateCell(int cidx)
        {
            // A cell passes only with positive area, faces that name it as cellA or cellB,
            // facepoints that list each face back, and a polygon that does not intersect itself.
            if (_mesh.CellPolygonArea(cidx) <= 0)
                return false;
            foreach (var f in Cells[cidx].Faces)
            {
                var globalFace = Faces[f];
                if (globalFace.cellA != cidx && globalFace.cellB != cidx)
                    return false;
                // Both ends of every face must list that face back, or the link is inconsistent.
                var fpA = FacePoints[globalFace.fpA];
                var fpB = FacePoints[globalFace.fpB];
                if (!fpA.Faces.Contains(f))
                    return false;
                if (!fpB.Faces.Contains(f))
                    return false;
            }
            if (_mesh.CellPolygon(cidx).SelfIntersects())
                return false;
            return true;
        }

        #endregion

        #region Experimental Face Collapse-Connection Methods     

        private bool ApplyBreaklines(IList<Polyline> breaklines)
        {
            if (breaklines == null || breaklines.Count == 0)
                return true;

            // The magnetic radius factor is 0.5 by default and 1.0 when the static test flag is
            // on.
            float magneticRadiusFactor = 0.5f;

#pragma warning disable CS0162 // Unreachable code detected
            if (EnableTestMagnetizationChanges)
                magneticRadiusFactor = 1.0f;
#pragma warning restore CS0162 // Unreachable code detected

            // The final false picks the direct move instead of the stepwise backoff.
            var fpsMoved = MagnetizeFacepointsEnsureNonColinear(
                                                    breaklines, 
                                                    out int collapsedFaceCount, 
                                                    out var intersectionMagnetization, 
                                                    magneticRadiusFactor,
                                                    false);

            // Nothing moved means no internal points or compaction are needed.
            if (fpsMoved.Count == 0)
                return true;

            // Gives faces whose ends were both snapped to one breakline the breakline's vertices
            // as internal points.
            EnforceInternalPoints(breaklines, fpsMoved, intersectionMagnetization);

            bool retVal = true;
            // Faces collapsed during magnetization were only nulled, so compaction is needed
            // before indexes can be trusted again.
            if(collapsedFaceCount > 0)
                retVal = SqueezeNullFFP();

            return retVal;
        }

        private Dictionary<int, Tuple<int, int>> MagnetizeFacepointsEnsureNonColinear(IList<Polyline> breaklines, out int collapsedFaceCount, out Dictionary<int, Tuple<int, int>> intersectionMagnetization, double magneticRadiusFactor = 0.5, bool useBackoffMethod = false)
        {
            // Maps each moved facepoint to the (breakline, segment) it snapped to.
            // intersectionMagnetization records the second breakline when the snap went to an
            // intersection.
            Dictionary<int, Tuple<int, int>> retVal = new Dictionary<int, Tuple<int, int>>();
            intersectionMagnetization = new Dictionary<int, Tuple<int, int>>();
            // Breakline segments are indexed by location and keyed by their (breakline, segment)
            // pair.
            SpatialIndex<Tuple<int, int>> spatialIndex = new SpatialIndex<Tuple<int, int>>(Perimeter.ComputeExtent());

            for (int iPline = 0; iPline < breaklines.Count; iPline++)
            {
                var pline = breaklines[iPline];
                for (int iSeg = 0; iSeg < pline.SegmentCount; iSeg++)
                    spatialIndex.Add(pline.Segments[iSeg], new Tuple<int, int>(iPline, iSeg));
            }

            List<LineCollectionIntersection> allIntersections = null;
            SpatialIndex<LineCollectionIntersection> intersectionSpatialIndex = null;
            
            // Intersections between the breaklines are indexed by their crossing point so the
            // search box can find nearby ones.
            allIntersections = PolylineCollection.GetAllIntersections(breaklines);
            intersectionSpatialIndex = new SpatialIndex<LineCollectionIntersection>(Perimeter.ComputeExtent());
            for(int i = 0; i < allIntersections.Count; i++)
            {
                var intersection = allIntersections[i];
                intersectionSpatialIndex.AddInBounds(intersection.Intersection.Point, intersection);
            }

            collapsedFaceCount = 0;

            for (int iFp = 0; iFp < FacePoints.Count; iFp++)
            {
                // Null facepoints, perimeter facepoints and facepoints already moved are skipped.
                // A collapse can add a merged facepoint's index to retVal before the loop reaches
                // it.
                if (!FacePoints[iFp].IsNull() && !_mesh.FacePointIsPerimeter(iFp) && !retVal.ContainsKey(iFp))
                {
                    int smallestAdjacentFaceIdx = _mesh.SmallestAdjacentFace(iFp, out int smallestAdjacentEdgeIdx, out double avgLengthOfAdjFp);
                    double avgLengthofAdjFace = _mesh.AverageFaceLengthAroundFacepoint(iFp);

                    // The search radius is the smaller of the average facepoint distance and half
                    // the average face length, times the factor. For example, 10 and 16 give
                    // min(10, 8) = 8, and 8 with factor 1.0.
                    var d = Math.Min(avgLengthOfAdjFp, avgLengthofAdjFace * .5f);
                    d *= magneticRadiusFactor;

                    var myFacePoint = FacePoints[iFp];
                    // The search box is 2d by 2d, built from the corner (x − d, y + d), so it is
                    // centred on the facepoint.
                    Extent ext = new Extent(new Point(myFacePoint.Point.X - d, myFacePoint.Point.Y + d), d * 2d, d * 2d);

                    var plineSegmentIndices = spatialIndex.GetElements(ext, true);
                    if (plineSegmentIndices.Count == 0)
                        continue;
                    // The nearest breakline segment and its nearest point become the snap target.
                    double bestDistanceToSegment = double.MaxValue;
                    Point targetPoint = Point.NullPoint;
                    Tuple<int, int> targetPlineIdx = null;
                    foreach (var plineSegIdx in plineSegmentIndices)
                    {
                        
                        Segment seg = breaklines[plineSegIdx.Item1].Segments[plineSegIdx.Item2];
                        double distanceToSegment = seg.DistanceToPoint(myFacePoint.Point);
                        if (distanceToSegment < bestDistanceToSegment)
                        {
                            targetPoint = seg.NearestPoint(myFacePoint.Point);
                            bestDistanceToSegment = distanceToSegment;
                            targetPlineIdx = plineSegIdx;
                        }
                    }

                    // The box can return segments farther than d, for example near its corners, so
                    // the true distance is checked again.
                    if (bestDistanceToSegment < d)
                    {
                        #region Break Attraction
                        
                        Tuple<int, int> bestIntersection = null;
                        // With the test flag on, an intersection involving the target breakline
                        // wins if it lies within d of the target point. Its A side becomes the
                        // target, and its B side is kept in bestIntersection.
                        if (EnableTestMagnetizationChanges)
                        {
                            var bestSegmentIndices = intersectionSpatialIndex.GetElements(ext, true);
                            double bestDistance = double.MaxValue;
                            Tuple<int, int> bestPlineIntersectionIndices = null; 
                            Tuple<int, int> partBestPlineIntersectionIndices = null;
                            Point bestPoint = Point.NullPoint;
                            foreach(var intersectionIndices in bestSegmentIndices)
                            {
                                LineCollectionIntersection plineIntersections = intersectionIndices;
                                int partA = plineIntersections.APolylineIndex;
                                int partB = plineIntersections.BPolylineIndex;
                                int partIdxA = plineIntersections.Intersection.AIntersection.SegmentIndex;
                                int partIdxB = plineIntersections.Intersection.BIntersection.SegmentIndex;

                                bool partIsMatch = false;
                                if (partA == targetPlineIdx.Item1 || partB == targetPlineIdx.Item1)
                                    partIsMatch = true;
                                if (partIsMatch)
                                {
                                    double dist = plineIntersections.Intersection.Point.DistanceTo(targetPoint);
                                    if (dist < bestDistance)
                                    {
                                        bestDistance = dist;
                                        bestPlineIntersectionIndices = new Tuple<int, int>(partA, partIdxA);
                                        partBestPlineIntersectionIndices = new Tuple<int, int>(partB, partIdxB);
                                        bestPoint = plineIntersections.Intersection.Point;
                                    }
                                }
                            }

                            if (bestDistance < d)
                            {
                                targetPoint = bestPoint;
                                bestDistanceToSegment = bestDistance;
                                targetPlineIdx = bestPlineIntersectionIndices;
                                bestIntersection = partBestPlineIntersectionIndices;
                            }
                        }

                        #endregion
                    
                        Point moveToPoint = new Point(targetPoint);
                       
                        // The backoff tries points from the target back toward the original in
                        // steps of 0.1. A valid move at j = 0 lands on the breakline and is
                        // recorded in retVal; a valid move at a later step only moves the point.
                        if (useBackoffMethod)
                        {
                            Segment exPoint = new Segment(moveToPoint, myFacePoint.Point);
                            bool validMove;
                            for (float j = 0; j <= 0.9; j = j + .1f)
                            {
                                Point testPoint = new Point(exPoint.PointAtFraction(j));
                                validMove = ValidateFacePointMove(iFp, testPoint);
                                if (validMove)
                                {
                                    myFacePoint.Point = testPoint;
                                    FacePoints[iFp] = myFacePoint;
                                    if (j != 0)
                                    {
                                        break;
                                    }
                                    retVal.Add(iFp, new Tuple<int, int>(targetPlineIdx.Item1, targetPlineIdx.Item2));
                                    break;
                                }
                            }
                        }
                        else if (ValidateFacePointMove(iFp, moveToPoint))
                        {
                            // The direct move is taken when every surrounding cell stays convex
                            // enough.
                            myFacePoint.Point = moveToPoint;
                            FacePoints[iFp] = myFacePoint;
                            retVal.Add(iFp, new Tuple<int, int>(targetPlineIdx.Item1, targetPlineIdx.Item2));
                            if (bestIntersection != null)
                                intersectionMagnetization.Add(iFp, new Tuple<int, int>(bestIntersection.Item1, bestIntersection.Item2));
                        }
                        else if(EnableTestMagnetizationChanges && ValidateFacePointMoveWithFaceCollapse(iFp, moveToPoint, smallestAdjacentFaceIdx)) // this is the smallest adj' face
                        {
                                // Otherwise the smallest adjacent face is collapsed, and the
                                // merged facepoint, which may have a different index from iFp, is
                                // placed on the target. That merged index is what gets recorded.
                                myFacePoint.Point = moveToPoint;
                                FacePoints[iFp] = myFacePoint;
                                // The face is only nulled here; ApplyBreaklines compacts the lists
                                // afterwards when collapsedFaceCount is above zero.
                                CollapseFace(smallestAdjacentFaceIdx, out int combinedFacepointIdx, moveToPoint);
                                collapsedFaceCount++;
                                retVal[combinedFacepointIdx] = new Tuple<int, int>(targetPlineIdx.Item1, targetPlineIdx.Item2);
                                if (bestIntersection != null)
                                    intersectionMagnetization[combinedFacepointIdx] = new Tuple<int, int>(bestIntersection.Item1, bestIntersection.Item2);
                        }
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Builds each surrounding cell's polygon from the FPNext of its faces in order, with the
        /// candidate point in place of the moving facepoint. Every one of those polygons must pass
        /// ArePointsConvexEnough.
        /// </summary>
        private bool ValidateFacePointMove(int fpIdx, Point candidateNewPt)
        {
            //Only validate the cells we cannot avoid connecting to
            var cellsTheAreConnectedTo = _mesh.GetCellsAroundFacepoint(fpIdx);
            foreach (int cIdx in cellsTheAreConnectedTo)
            {
                // Get the test cell
                Cell cell = Cells[cIdx];
                List<Point> ptz = new List<Point>();
                //For each face of testcell, Get the points on that face
                foreach (var fIdx in from int fIdx in cell.Faces
                                     select Faces[fIdx].GetFPNext(cIdx))
                {
                    // The loop variable is a facepoint index, since the query yields FPNext
                    // values.
                    if (fIdx == fpIdx)
                        ptz.Add(candidateNewPt);
                    else
                        ptz.Add(FacePoints[fIdx].Point);
                }

                //Populate the points into a bag that represents a geometric shape.
                //If the point is colinear / beveled too far out / the geometric shapes super-ceeded a certain angle tolerance, then try to move the point back in again.

                if (!ArePointsConvexEnough(ptz))
                    return false;
            }
            return true;
        }
        private bool ValidateFacePointMoveWithFaceCollapse(int fpMoveIdx, Point candidateNewPt, int collapseFaceIdx)
        {
            var fpMove = FacePoints[fpMoveIdx];
            
            var collapseface = Faces[collapseFaceIdx];
            // The facepoint at the other end of the face to collapse is where the moving point
            // merges.
            var fpCollapseToIdx = collapseface.OtherFacepoint(fpMoveIdx);

            var fpCollapseTo = FacePoints[fpCollapseToIdx];

            var collapseCellAIdx = collapseface.cellA;
            var collapseCellBIdx = collapseface.cellB;

            //Only validate the cells we cannot avoid connecting to
            var cellsTheAreConnectedTo = _mesh.GetCellsAroundFacepoint(fpMoveIdx);
            // Cells around both facepoints are tested, since after the merge they all share the
            // candidate point.
            cellsTheAreConnectedTo.AddRange(_mesh.GetCellsAroundFacepoint(fpCollapseToIdx));
            var cells = cellsTheAreConnectedTo.Distinct().ToList();
            foreach (int cIdx in cells)
            {
                // A -1 means a facepoint borders the outside, and the combined move is refused.
                if(cIdx == -1)
                   return false; // Canceling a face collapse next to the perimeter.

                // Get the test cell
                Cell cell = Cells[cIdx];
                List<Point> ptz = new List<Point>();
                //For each face of testcell, Get the points on that face
                foreach (var fIdx in cell.Faces)
                {
                    // The face to collapse is left out, and both merging facepoints are replaced
                    // by the candidate point.
                    if(fIdx == collapseFaceIdx) continue;
                    var fpIdx = Faces[fIdx].GetFPNext(cIdx);
                    if (fpIdx == fpMoveIdx || fpIdx == fpCollapseToIdx)
                        ptz.Add(candidateNewPt);
                    else
                        ptz.Add(FacePoints[fpIdx].Point);
                }

                //Populate the points into a bag that represents a geometric shape.
                //If the point is colinear / beveled too far out / the geometric shapes super-ceeded a certain angle tolerance, then try to move the point back in again.

                if (!ArePointsConvexEnough(ptz))
                    return false;
            }

            var cellA = collapseCellAIdx;
            var cellB = collapseCellBIdx;
            // Both cells of the face must exist for the length test.
            if (cellA == -1 || cellB == -1)
                return false;
            var ptA =  Cells[cellA].Point;
            var ptB = Cells[cellB].Point;
            
            double faceLength = _mesh.FaceSimpleLength(collapseFaceIdx);
            // The face must be shorter than 40% of the distance between its two cells. For
            // example, cells 10 apart accept a face of 3 but not 5.
            if (faceLength < ptA.DistanceTo(ptB) * 0.4)
                return true;
            return false;
        }
        private bool ArePointsStrictlyConvex(List<Point> pts)
        {
            // Fewer than three points throws here, unlike ArePointsConvexEnough, which returns
            // false.
            if (pts == null || pts.Count <= 2) throw new ArgumentException("This isn't a polygon");

            // A cross product at or below 0.0001 at any vertex fails the polygon.
            Func<Point, Point, Point, bool> testCcwPolyBend = (pt1, pt2, pt3) =>
            {
                if (Vector.CrossProduct(pt1, pt2, pt3) <= 0.0001f) return true;
                return false;
            };

            int c = pts.Count;
            for (int i = 0; i <= c - 3; i++)
                if (testCcwPolyBend(pts[i], pts[i + 1], pts[i + 2]))
                    return false;
            // The last two checks cover the triples that wrap around the list end. With 4 points
            // the loop tests (0,1,2) and (1,2,3), and these add (2,3,0) and (3,0,1).
            if (testCcwPolyBend(pts[c - 2], pts[c - 1], pts[0]))
                return false;
            if (testCcwPolyBend(pts[c - 1], pts[0], pts[1]))
                return false;
            return true;
        }
        private bool ArePointsConvexEnough(List<Point> pts)
        {
            // Fewer than three points cannot form a polygon and simply fail.
            if (pts == null || pts.Count <= 2) return false;

            Func<Point, Point, Point, bool> testCcwPolyBend = (pt1, pt2, pt3) =>
            {
                // The threshold is 1e-8, and the angle test also rejects vertices bent nearly
                // straight.
                if (Vector.CrossProduct(pt1, pt2, pt3) <= 0.00000001) return true;
                if (Vector.AngleBetween(pt2, pt3, pt1) >= 2.9670597283903604) return true;  // reject bends of 170 degrees or more
                return false;
            };

            // Every vertex is tested once, including the two wraparound triples after the loop.
            int c = pts.Count;
            for (int i = 0; i <= c - 3; i++)
                if (testCcwPolyBend(pts[i], pts[i + 1], pts[i + 2]))
                    return false;
            if (testCcwPolyBend(pts[c - 2], pts[c - 1], pts[0]))
                return false;
            if (testCcwPolyBend(pts[c - 1], pts[0], pts[1]))
                return false;
            return true;
        }

        /// <summary>
        /// Selects interior faces shorter than 5% of the distance between their cells, where both
        /// cells have more than 3 faces. For example, cells 20 apart select a face shorter than 1.
        /// heuristicFactor scales that 5% limit.
        /// </summary>
        private List<int> GetAllCollapsibleFaces(ref bool needsAnotherPass, double heuristicFactor = 1.0d)
        {
            List<int> collapse = new List<int>();
            // Cleared on entry and set only when a candidate is deferred.
            needsAnotherPass = false;
            for (int i = 0; i <= Faces.Count - 1; i++)
            {
                // Perimeter faces are skipped, so both cellA and cellB below are valid indexes.
                if (_mesh.FaceIsPerimeter(i)) continue; 
                Face f = Faces[i];
                FacePoint fpA = FacePoints[f.fpA];
                FacePoint fpB = FacePoints[f.fpB];
                Cell cellA = Cells[f.cellA];
                Cell cellB = Cells[f.cellB];
                double faceLength = fpA.Point.DistanceTo(fpB.Point);
                // Any face touching a chosen face's cells or facepoints is deferred, so no two
                // faces in one pass share a cell or facepoint.
                double cellDistance = cellA.Point.DistanceTo(cellB.Point);
                // let's say that if the face is less than 5% of the cell-cell line length and 
                // the cells themselves are squares (> 3), we will mark the face for removal
                if (faceLength < cellDistance * 0.05 * heuristicFactor && cellA.Faces.Count > 3 && cellB.Faces.Count > 3)
                {
                    // only allow one combination of FF at a time.
                    if (cellA.Faces.Any(ff => collapse.Contains(ff)) || cellB.Faces.Any(ff => collapse.Contains(ff)))
                        needsAnotherPass = true;
                    else if (fpA.Faces.Any(ff => collapse.Contains(ff)) || fpB.Faces.Any(ff => collapse.Contains(ff)))
                        needsAnotherPass = true;
                    else
                        collapse.Add(i);
                }
            }
            return collapse;
        }

        /// <summary>
        /// Same test as GetAllCollapsibleFaces, limited to faces around the given facepoints; it
        /// defers conflicting candidates without reporting them.
        /// </summary>
        private List<int> GetCollapsibleFaces(List<int> connectedToFacepoints, double heuristicFactor = 1.0d)
        {
            // Each face is considered once even when several of the given facepoints share it.
            List<int> facesToCheck = connectedToFacepoints.SelectMany(fp => FacePoints[fp].Faces).Distinct().ToList();
            List<int> collapse = new List<int>();
            foreach (int i in facesToCheck)
            {
                if (_mesh.FaceIsPerimeter(i)) continue; 
                Face f = Faces[i];
                FacePoint fpA = FacePoints[f.fpA];
                FacePoint fpB = FacePoints[f.fpB];
                Cell cellA = Cells[f.cellA];
                Cell cellB = Cells[f.cellB];
                double faceLength = fpA.Point.DistanceTo(fpB.Point);
                double cellDistance = cellA.Point.DistanceTo(cellB.Point);
                // let's say that if the face is less than 5% of the cell-cell line length and 
                // the cells themselves are squares (> 3), we will mark the face for removal
                if (faceLength < cellDistance * 0.05 * heuristicFactor && cellA.Faces.Count > 3 && cellB.Faces.Count > 3)
                {
                    if(!cellA.Faces.Any(ff => collapse.Contains(ff)))
                        if (!cellB.Faces.Any(ff => collapse.Contains(ff)))
                            if (!fpA.Faces.Any(ff => collapse.Contains(ff)))
                                if (!fpB.Faces.Any(ff => collapse.Contains(ff)))
                                    collapse.Add(i);
                }
            }
            return collapse;
        }
        
        
        private bool CollapseFaces(List<int> faceList)
        {
            // CollapseFace only nulls entries and never removes them, so the indexes in faceList
            // stay valid until the single compaction at the end.
            foreach (int f in faceList)
                CollapseFace(f, out int fpIdx);
           
            return SqueezeNullFFP();
        }

        /// <summary>
        /// Collapses the face into facepoint idx 0.
        /// </summary>
        /// <param name="fCollapseIdx"></param>
        /// <param name="newFpIdx"></param>
        /// <param name="collapseToPoint"></param>
        private void CollapseFace(int fCollapseIdx, out int newFpIdx, Point? collapseToPoint = null)
        {
            // Merges the face's two facepoints into the slot of fpA, removes the face from its
            // cells, and marks the face and the fpB slot as null for SqueezeNullFFP.
            Face fColl = Faces[fCollapseIdx];
            Cell cellA = Cells[fColl.cellA];
            // A perimeter face has cellB == -1, so only cellA is edited in that case.
            bool collapsingToPerimeter = fColl.cellB == -1;
            // A default cell stands in for cellB so the variable is set; it is never read when
            // collapsing a perimeter face.
            Cell cellB = new Cell();
            if(!collapsingToPerimeter)
                cellB = Cells[fColl.cellB];
            int fpA = fColl.fpA;
            int fpB = fColl.fpB;
            FacePoint facepointA = FacePoints[fpA];
            // Both facepoints are read before either slot is overwritten below.
            FacePoint facepointB = FacePoints[fpB];
            //it is NOT safe to remove boundary facepoints - otherwise, the segment length validtion will CRASH!
            bool cp = _mesh.FacePointIsPerimeter(fpA) || _mesh.FacePointIsPerimeter(fpB);
            //remove the face from faces and each cell's member list of faces
            //if Face was an array and not a list, convert it to a list.
            if (cellA.Faces is int[])
            {
                // Removing an entry from an int[] through the list interface throws
                // NotSupportedException, so arrays are turned into Lists first.
                cellA.Faces = cellA.Faces.ToList();
                Cells[fColl.cellA] = cellA;
            }
            if (!collapsingToPerimeter && cellB.Faces is int[])
            {
                cellB.Faces = cellB.Faces.ToList();
                Cells[fColl.cellB] = cellB;
            }

            // The face leaves both cells' lists before being nulled, so neither cell keeps a link
            // to it.
            cellA.Faces.Remove(fCollapseIdx);
            if (!collapsingToPerimeter)
                cellB.Faces.Remove(fCollapseIdx);

            //facepointcombine
            FacePoint combined;
            
            // The merged position is the supplied point when given. Otherwise a perimeter
            // facepoint keeps its position, with A tried before B, and failing both the midpoint
            // is used.
            if (collapseToPoint == null || !collapseToPoint.HasValue)
            {
                if (_mesh.FacePointIsPerimeter(fpA))
                    combined = new FacePoint(facepointA.Point);
                else if (_mesh.FacePointIsPerimeter(fpB))
                    combined = new FacePoint(facepointB.Point);
                else
                    combined = new FacePoint(facepointA.Point.Midpoint(facepointB.Point));
            }
            else
                combined = new FacePoint(collapseToPoint.Value);


            List<int> facesToCombineWithLScratch = new List<int>();
            // The merged fan is fpA's faces in order, with the collapsed face replaced by fpB's
            // other faces taken CCW after it. For example, A = [1, 2, 3] and B = [2, 5, 6],
            // collapsing face 2, give 1, then B's others, then 3.
            for (int i = 0; i < facepointA.Faces.Count; i++)
            {
                int fIdx = facepointA.Faces[i];
                if (fIdx == fCollapseIdx)
                {
                    // The loop below runs Count - 1 times, so it visits every face of fpB except
                    // the collapsed one.
                    int fLocalA_Idx = facepointB.Faces.IndexOf(fCollapseIdx);

                    // Need to add all the faces associated with facepointB (except for fCollapseIdx).
                    for (int j = 0; j < facepointB.Faces.Count - 1; j++)
                    {
                        int nextNeigh = facepointB.CCWFaceByLocalIndex(fLocalA_Idx);
                        facesToCombineWithLScratch.Add(facepointB.Faces[nextNeigh]);
                        fLocalA_Idx = nextNeigh;
                    }
                    continue;
                }
                facesToCombineWithLScratch.Add(fIdx);
            }
            combined.Faces = facesToCombineWithLScratch;
            // The merged facepoint reuses fpA's index, and fpB's slot becomes null until
            // compaction removes it.
            FacePoints[fpA] = combined;
            FacePoints[fpB] = FacePoint.NullFacePoint;

            //set the faces for this facepoint
            newFpIdx = fpA;
            // Any face in the merged fan that still refers to fpB is pointed at fpA instead.
            foreach (int faceIdx in combined.Faces)
            {
                Face f = Faces[faceIdx];
                if (f.fpA == fpB)
                    f.fpA = fpA;
                else if (f.fpB == fpB)
                    f.fpB = fpA;
                Faces[faceIdx] = f;
            }

            //special case for when the facepoint is connected to the perimeter
            if (cp)
            {
                // A face counts as exterior when it has no cellB or its cellB is virtual.
                Func<int, bool> exFaceIndicates = (f) =>
                {
                    var cellbIndex = Faces[f].cellB;
                    if (cellbIndex == -1) return true;
                    else if (_mesh.CellIsVirtual(cellbIndex)) return true;
                    else return false;
                };

                // The list is rotated one step at a time until both ends are exterior faces, at
                // most Count times. It is the same List object stored in combined.Faces, so the
                // rotation reorders the stored facepoint's faces.
                for (int i = 0; (!exFaceIndicates(facesToCombineWithLScratch.First()) || !exFaceIndicates(facesToCombineWithLScratch.Last())) && i < facesToCombineWithLScratch.Count; i++)
                {
                    facesToCombineWithLScratch.Add(facesToCombineWithLScratch.First());
                    facesToCombineWithLScratch.RemoveAt(0);
                }
            }

            //clear the faces between the two points
            Faces[fCollapseIdx] = Face.NullFace();
        }

        /// <summary>
        /// Removes null faces and facepoints and renumbers every reference to them. Each surviving
        /// face's new index is its old index minus the nulls before it; for example, with faces 1
        /// and 3 null, face 2 becomes 1, face 4 becomes 2 and face 5 becomes 3.
        /// </summary>
        private bool SqueezeNullFFP()
        {
            #region Declarations
            List<int> bad = new List<int>();

            // The new arrays are sized from the number of non-null entries.
            var totalFacesRemoved = Faces.Where(f => f.IsNull()).Count();
            var totalFacepntsRemoved = FacePoints.Where(fp => fp.IsNull()).Count();

            Face[] faces = new Face[Faces.Count - totalFacesRemoved];
            FacePoint[] fps = new FacePoint[FacePoints.Count - totalFacepntsRemoved];
            #endregion

            #region Squeezing Faces
            var facesRemovedSoFar = 0;
            for (int i = 0; i < Faces.Count; i++)
            {
                Face f = Faces[i];
                if (f.IsNull())
                {
                    facesRemovedSoFar++;
                    continue;
                }
                else if (facesRemovedSoFar == 0)
                    faces[i] = f;
                else
                {
                    // The face's new index is written into both cells' lists and both facepoints'
                    // lists before the facepoint pass.
                    var iNew = i - facesRemovedSoFar;
                    var cAIdx = f.cellA;
                    var cA = Cells[cAIdx];
                    var indxA = cA.Faces.IndexOf(i);
                    // A face missing from its own cell's list means the links disagree; the cell
                    // is flagged, and the face loop stops.
                    if (indxA == -1)
                    {
                        bad.Add(cAIdx);
                        break;
                    }
                    cA.Faces[indxA] = iNew;
                    var cBIdx = f.cellB;
                    if (cBIdx != -1)
                    {
                        var cB = Cells[cBIdx];
                        var indxB = cB.Faces.IndexOf(i);
                        if (indxB == -1)
                        {
                            bad.Add(cBIdx);
                            break;
                        }
                        cB.Faces[indxB] = iNew;
                    }
                    var fpAidx = f.fpA;
                    var fpBidx = f.fpB;
                    var fpA = FacePoints[fpAidx];
                    var fpB = FacePoints[fpBidx];

                    // Null facepoints are skipped here; their slots are dropped in the next loop.
                    if (!fpA.IsNull())
                    {
                        var indxFpA = fpA.Faces.IndexOf(i);
                        if (indxFpA == -1)
                        {
                            bad.Add(cAIdx);
                            bad.Add(cBIdx);
                            break;
                        }
                        fpA.Faces[indxFpA] = iNew;
                    }
                    if (!fpB.IsNull())
                    {
                        var indxFpB = fpB.Faces.IndexOf(i);
                        if (indxFpB == -1)
                        {
                            bad.Add(cAIdx);
                            bad.Add(cBIdx);
                            break;
                        }
                        fpB.Faces[indxFpB] = iNew;
                    }
                    faces[iNew] = f;
                }
            }
            // Any flagged cell ends compaction with a cell error, and the lists stay uncompacted.
            if (!ValidateSqueezeErrors(bad)) return false;
            #endregion

            //(optimiztion - can be done in the above loop assuming fix-its are properly sorted upon iteration)
            #region Squeezing FacePoints
            int facepntsRemovedsofar = 0;
            // Surviving facepoints move down by the number of nulls before them. Their faces were
            // already renumbered above, so the new faces array is indexed directly.
            for (int i = 0; i <= FacePoints.Count - 1; i++)
            {
                FacePoint fp = FacePoints[i];
                if (fp.IsNull())
                {
                    facepntsRemovedsofar++;
                    continue;
                }
                else if (facepntsRemovedsofar == 0)
                    fps[i] = fp;
                else
                {
                    var newIdx = i - facepntsRemovedsofar;

                    //damage abatement for squeezing faces (see above loop)
                    foreach (var fIdx in fp.Faces)
                    {
                        // A face that names the facepoint at neither end means the links disagree,
                        // and an exception is thrown.
                        var f = faces[fIdx];
                        if (f.fpA == i) f.fpA = newIdx;
                        else if (f.fpB == i) f.fpB = newIdx;
                        else throw new Exception("Bad Face/FacePoint pointer agreement");
                    }

                    //just modify the facepoint pointers
                    fps[newIdx] = fp;
                }
            }
            if (!ValidateSqueezeErrors(bad)) return false;
            #endregion

            // The compacted arrays replace the mesh's lists only after both passes succeed.
            Faces = faces.ToList();
            FacePoints = fps.ToList();

            return true;
        }

        /// <summary>
        /// Enforces Facepoint collapses in-place and puts internal points in their place before magicnization occurrences for moved 
        /// Facepoints near breaklines.
        /// </summary>
        /// <param name="breaklines"></param>
        /// <param name="fpsMoved"></param>
        /// <param name="fpsMovedSecondPass"></param>
        private void EnforceInternalPoints(IList<Polyline> breaklines, Dictionary<int, Tuple<int, int>> fpsMoved, Dictionary<int, Tuple<int, int>> fpsMovedSecondPass = null)
        {
            // For each interior face whose two ends snapped to the same breakline,
            // f.InternalPoints is set to that breakline's vertices between the two snap segments.
            for (int faceIdx = 0; faceIdx < Faces.Count; faceIdx++)
            {
                Face f = Faces[faceIdx];
                // Null faces left by collapses are skipped.
                if (f.IsNull()) continue;
                if (_mesh.FaceIsPerimeter(faceIdx)) continue;
                if (fpsMoved.ContainsKey(f.fpA) && fpsMoved.ContainsKey(f.fpB))
                {
                    var pairA = fpsMoved[f.fpA];
                    var pairB = fpsMoved[f.fpB];
                    // Ends on different breaklines can still match through the intersection map,
                    // which substitutes the second breakline for one end.
                    if (pairA.Item1 != pairB.Item1) //not connected to the same line
                    {
                        // Without an intersection map, ends on different breaklines are skipped.
                        if (fpsMovedSecondPass == null) continue;
                        if (fpsMovedSecondPass.ContainsKey(f.fpA))
                        {
                            var pairAs = fpsMovedSecondPass[f.fpA];
                            if (pairAs.Item1 != pairB.Item1) //not connected to the same line
                                continue;
                            pairA = pairAs;
                        }
                        else if (fpsMovedSecondPass.ContainsKey(f.fpB))
                        {
                            var pairBs = fpsMovedSecondPass[f.fpB];
                            if (pairBs.Item1 != pairA.Item1) //not connected to the same line
                                continue;
                            pairB = pairBs;
                        }
                        else
                            continue;
                    }
                    // Ends on the same segment have no breakline vertex between them.
                    if (pairA.Item2 != pairB.Item2)
                    {
                        // With end A on segment 2 and end B on segment 5, the B ends of segments
                        // 2, 3 and 4 are taken. Segments shorter than 1e-6 are skipped.
                        if (pairA.Item2 < pairB.Item2)
                        {
                            List<Point> internalPoints = new List<Point>();
                            for (int i = pairA.Item2; i < pairB.Item2; i++)
                            {
                                var segment = breaklines[pairA.Item1].Segments[i];
                                if (segment.A.DistanceTo(segment.B) < 0.000001) continue;
                                internalPoints.Add(segment.B);
                            }
                            f.InternalPoints = internalPoints;
                        }
                        else
                        {
                            List<Point> internalPoints = new List<Point>();
                            // The vertices are gathered from B's segment upward and then reversed,
                            // so they run from fpA toward fpB.
                            for (int i = pairB.Item2; i < pairA.Item2; i++)
                            {
                                var segment = breaklines[pairA.Item1].Segments[i];
                                if (segment.A.DistanceTo(segment.B) < 0.000001) continue;
                                internalPoints.Add(segment.B);
                            }
                            internalPoints.Reverse();
                            f.InternalPoints = internalPoints;
                        }

                        // Points within 1e-6 of either facepoint are dropped, so no vertex is
                        // repeated.
                        if (f.InternalPoints.Count > 0)
                        {
                            Point firstInt = f.InternalPoints.First();
                            FacePoint FPA = FacePoints[f.fpA];
                            if (firstInt.DistanceTo(FPA.Point) < 0.000001)
                                f.InternalPoints.RemoveAt(0);
                            if (f.InternalPoints.Count > 0)
                            {
                                Point lastInt = f.InternalPoints.Last();
                                if (lastInt.DistanceTo(FacePoints[f.fpB].Point) < 0.000001)
                                    f.InternalPoints.RemoveAt(f.InternalPoints.Count - 1);
                            }
                        }
                        // If either cell fails ValidateCell with the new points, f.InternalPoints
                        // is set to null. Perimeter faces were skipped, so both cells exist.
                        if (!ValidateCell(f.cellA) || !ValidateCell(f.cellB))
                        {
                            f.InternalPoints = null;
                        }
                    }
                }
            }
        }

        #endregion


    }
}
