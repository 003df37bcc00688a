/*
 * Holds a polygon mesh as three index-linked lists. Each face names its end face points (fpA, fpB)
 * and the cells on either side (cellA, cellB, with -1 for none), and each cell and face point
 * lists the indexes of its faces. Geometry such as cell polygons, face polylines and segments is
 * rebuilt on demand from these links. Costly derived data (spatial indexes, cell areas,
 * cross-product weights, square-cell flags) is built on first request and cached. Cells with
 * exactly one face count as virtual and are expected after all real cells. The full constructor
 * calls Init; a mesh built by Stream(BinaryReader) or NullMesh gets no buffer pools until Init is
 * called.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Geospatial.DataStructures;
using Geospatial.Hdf5;
using Geospatial.PairedData;
using Utility;
using Utility.Memory;
using Utility.Extensions;
using Utility.Hashing;
using Parallel = Utility.Parallel;

namespace Geospatial.Vectors {
    [DebuggerDisplay("{CellCount} Cells, ({MeshCompletionState})")]
    public partial class Mesh {
        //Public layout
        public List<FacePoint> FacePoints = new List<FacePoint>();
        /// <summary>
        /// Faces are reference objects, so code such as SetFaceMinElevation changes them in place
        /// through this list.
        /// </summary>
        public List<Face> Faces = new List<Face>();
        /// <summary>
        /// Order matters: NonVirtualCellCount is the index of the first one-face cell, so loops
        /// bounded by it treat every later cell as virtual.
        /// </summary>
        public Cell[] Cells;
        /// <summary>
        /// Filled only when the mesh is read by Stream(BinaryReader), and written back by
        /// Stream(BinaryWriter) together with Cells.
        /// </summary>
        public float[] CellMinimumElevations;
        public Polygon Perimeter { get; set; }
        /// <summary>
        /// Read by IsValid and by IsReadable, where it decides whether a
        /// FacePerimeterConnectionError mesh can still be read.
        /// </summary>
        public bool FatalPerimeterError { get; set; }

        //Pertinent methods
        public bool IsValid() {
            // Any empty cell, face or face point collection, a null extent, a fatal perimeter
            // error or an invalid perimeter polygon makes the mesh invalid.
            if (Utility.Extensions.IListExtensions.IsNullOrEmpty(Cells) || Faces.IsNullOrEmpty() || FacePoints.IsNullOrEmpty() || Extent.IsNull() ||
                FatalPerimeterError || !Polygon.IsValidPolygon(Perimeter)) {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Created by Init: the cell pool is sized to the real (non-virtual) cell count, the other
        /// two to the face and face point counts.
        /// </summary>
        public BufferPool<float> CellPool;
        public BufferPool<float> FacePool;
        public BufferPool<float> FacePointPool;

        /// <summary>
        /// Both views are created in the parameterless constructor and hold this mesh, so every
        /// constructor path gets them.
        /// </summary>
        public VirtualMeshCellPolygonCollection CellPolygons { get; private set; }
        public VirtualMeshCellPointCollection CellCenters { get; private set; }

        /// <summary>
        /// Starts as the null extent; Init and Stream(BinaryReader) set it from the perimeter, and
        /// the spatial indexes below are sized from it.
        /// </summary>
        private Extent _extent = Extent.NullExtent;
        public Extent Extent {
            get { return _extent; }
            set { _extent = value; }
        }

        /// <summary>
        /// Filled on the first GetMeshStatistics call and reused afterwards; it is set without a
        /// lock.
        /// </summary>
        private MeshStatistics _meshStatistics;
        /// <summary>
        /// Read per face index by FaceCentroidDistance.
        /// </summary>
        private float[] _faceCentroidStation;
        /// <summary>
        /// Built once by GetCellSpatialIndex, holding only non-virtual cells.
        /// </summary>
        private SpatialIndex<int> _cellSpatialIndex;
        private double[] _cellAreas;
        private SpatialIndex<int> _faceSpatialIndex;
        /// <summary>
        /// One row per non-virtual cell and one column per face position, filled by
        /// ComputeBensFacepointWeights.
        /// </summary>
        private double[,] _benFpWeights;
        /// <summary>
        /// One flag per non-virtual cell, set when IsCellSquare reports an axis-aligned square.
        /// </summary>
        private BitArray _squareCells;
        /// <summary>
        /// Each lock guards exactly one lazily built cache and is passed with it to
        /// LazyThreadsafe.AllocateOnce, so concurrent first callers don't build it twice.
        /// </summary>
        private readonly object _cellSpIdxLock = new object();
        private readonly object _cellAreaLock = new object();
        private readonly object _faceSpIdxLock = new object();
        private readonly object _benFpWeightsLock = new object();
        private readonly object _squareCellLock = new object();
        public double LargestCellArea { get { return Double.NaN; } }
        public double SmallestCellArea { get { return Double.NaN; } }
        /// <summary>
        /// Zero while Cells is null, which NullMesh avoids by using an empty array.
        /// </summary>
        public int CellCount { get { return Cells?.Length ?? 0; } }
        /// <summary>
        /// -1 means not yet computed; otherwise the cached index of the first virtual cell.
        /// </summary>
        private int _virtCellCt = -1;
        public int NonVirtualCellCount {
            get {
                // Scans cells in order and stops at the first one with exactly one face. For face
                // counts [4, 3, 5, 1, 1] the result is 3. With no virtual cell it is Cells.Length.
                // Once cached, the value does not follow later changes to Cells.
                if (_virtCellCt == -1) {
                    // A null or empty Cells array returns 0 without caching, so the count is
                    // worked out again once cells are assigned.
                    if (IListExtensions.IsNullOrEmpty(Cells)) { return 0; }
                    for (int c = 0; c < Cells.Length; c++) {
                        if (CellIsVirtual(c)) {
                            _virtCellCt = c;
                            break;
                        }
                    }
                    if (_virtCellCt == -1) { _virtCellCt = Cells.Length; }
                }
                return _virtCellCt;
            }
        }

        public int FacePointCount { get { return FacePoints?.Count ?? 0; } }
        public int FaceCount { get { return Faces?.Count ?? 0; } }
        public String StatusMessage { get; set; }
        public List<int> BadIndexes { get; set; }
        public MeshStatus MeshCompletionState { get; set; }
        /// <summary>
        /// Only MeshStatus.Complete counts as complete; IsReadable accepts a wider set of states.
        /// </summary>
        public bool IsComplete { get { return MeshCompletionState == MeshStatus.Complete; } }

        /// <summary>
        /// Computed once from this mesh; later changes to cells are not reflected until the cached
        /// statistics are cleared elsewhere.
        /// </summary>
        public MeshStatistics GetMeshStatistics() {
            if (_meshStatistics == null) {
                _meshStatistics = MeshStatistics.ComputeCellStatistics(this);
            }
            return _meshStatistics;
        }

        /// <summary>
        /// One ten-thousandth of the smallest cell area: a smallest cell of 100 square units gives
        /// 0.01. Reading it computes the statistics if needed.
        /// </summary>
        public double AreaTolerance { get { return GetMeshStatistics().CellMinimumArea / 10000.0; } }
        /// <summary>
        /// One percent of the side of a square with the smallest cell area: an area of 100 gives
        /// sqrt(100) × 0.01 = 0.1. CompareMeshes uses it as its point-matching distance.
        /// </summary>
        public double LengthTolerance { get { return System.Math.Sqrt(GetMeshStatistics().CellMinimumArea) * 0.01; } }

        /// <summary>
        /// Builds an empty mesh that carries an error state. Init is not called, so its pools stay
        /// unset. An empty message becomes the default text.
        /// </summary>
        public static Mesh NullMesh(String msg = "", MeshStatus err = MeshStatus.UnknownError) {
            Mesh nullMesh = new Mesh {
                Cells = Array.Empty<Cell>(), Faces = new List<Face>(), FacePoints = new List<FacePoint>(),
                Perimeter = Polygon.NullPolygon(), Extent = Vectors.Extent.NullExtent, MeshCompletionState = err,
            };
            if (String.IsNullOrEmpty(msg)) {
                nullMesh.StatusMessage = "Mesh not created";
            } else {
                nullMesh.StatusMessage = msg;
            }
            return nullMesh;
        }

        /// <summary>
        /// Every other constructor chains here or uses an object initializer, so the virtual
        /// collections always exist.
        /// </summary>
        public Mesh() {
            CellPolygons = new VirtualMeshCellPolygonCollection(this);
            CellCenters = new VirtualMeshCellPointCollection(this);
        }

        /// <summary>
        /// Marks the mesh Complete without checking it and calls Init, so perim must be non-null
        /// for Init's extent calculation.
        /// </summary>
        public Mesh(Polygon perim, Cell[] cells, List<Face> faces, List<FacePoint> facePoints) : this() {
            Cells = cells;
            Faces = faces;
            FacePoints = facePoints;
            Perimeter = perim;
            MeshCompletionState = MeshStatus.Complete;
            Init();
        }

        /// <summary>
        /// Needs Perimeter, Cells, Faces and FacePoints in place. Reading NonVirtualCellCount here
        /// also fills its cache, so cells must be final before this call.
        /// </summary>
        public void Init() {
            Extent = Perimeter.ComputeExtent();
            CellPool = new BufferPool<float>(NonVirtualCellCount);
            FacePool = new BufferPool<float>(FaceCount);
            FacePointPool = new BufferPool<float>(FacePointCount);
        }

        /// <summary>
        /// Write order is perimeter, cells with minimum elevations, faces, then face points;
        /// Stream(BinaryReader) reads in the same order.
        /// </summary>
        public void Stream(BinaryWriter bw) {
            Perimeter.Stream(bw);
            Cell.Stream(bw, Cells, CellMinimumElevations);
            Face.Stream(bw, Faces);
            FacePoint.Stream(bw, FacePoints);
        }

        /// <summary>
        /// Rebuilds the lists in the write order and sets only the extent. The completion state
        /// keeps its default and Init is not called, so the pools stay unset.
        /// </summary>
        public static Mesh Stream(BinaryReader br) {
            Polygon perim = Polygon.Stream(br);
            Cell[] cells = Cell.Stream(br, out float[] cellMinElev);
            List<Face> faces = Face.Stream(br).ToList();
            List<FacePoint> fps = FacePoint.Stream(br).ToList();
            var retn = new Mesh {
                Perimeter = perim, Cells = cells, CellMinimumElevations = cellMinElev, Faces = faces, FacePoints = fps
            };
            // Sets the field directly; the result matches assigning the Extent property.
            retn._extent = retn.Perimeter.ComputeExtent();
            return retn;
        }

        /// <summary>
        /// Checks the two-way links. Each cell must have faces, and each of its faces must name it
        /// as cellA or cellB. Each face with a real cell on a side must appear in that cell's list,
        /// and must appear in both end face points' lists. No face point may list a face twice. It
        /// returns false at the first broken link. Out-of-range indexes throw instead of returning
        /// false.
        /// </summary>
        public bool SanityCheck() {
            for (int c = 0; c < Cells.Length; c++) {
                Cell cell = Cells[c];
                if (cell.Faces == null || cell.Faces.Count == 0) { return false; }
                foreach (int fIdx in cell.Faces) {
                    Face face = Faces[fIdx];
                    if (face.cellA != c && face.cellB != c) { return false; }
                }
            }
            for (int f = 0; f < Faces.Count; f++) {
                Face face = Faces[f];
                // -1 on a side means no cell there, so no back link is required.
                if (face.cellA != -1) {
                    Cell ca = Cells[face.cellA];
                    bool ok = false;
                    foreach (int fIdx in ca.Faces) { if (fIdx == f) { ok = true; } }
                    if (ok == false) { return false; }
                }
                if (face.cellB != -1) {
                    Cell cb = Cells[face.cellB];
                    bool ok = false;
                    foreach (int fIdx in cb.Faces) { if (fIdx == f) { ok = true; } }
                    if (ok == false) { return false; }
                }
                // Face point indexes are not tested for -1 here, so every face must have both
                // endpoints for this check to run.
                FacePoint fpA = FacePoints[face.fpA];
                FacePoint fpB = FacePoints[face.fpB];
                {
                    bool ok = false; //A
                    foreach (int fIdx in fpA.Faces) { if (fIdx == f) { ok = true; } }
                    if (ok == false) { return false; }
                    {
                        bool ok2 = false; //B
                        foreach (int fIdx in fpB.Faces) { if (fIdx == f) { ok2 = true; } }
                        if (ok2 == false) { return false; }
                    }
                }
            }
            for (int fp = 0; fp < FacePoints.Count; fp++) {
                FacePoint fP = FacePoints[fp];
                // A face listed twice makes the list longer than its distinct count.
                if (fP.Faces.Count != fP.Faces.Distinct().Count()) { return false; }
            }
            return true;
        }

        /// <summary>
        /// Only cell center points and the perimeter feed the hash, so two meshes with the same
        /// cells and perimeter but different faces hash alike.
        /// </summary>
        public void MD5HashAppend(Hash hash) {
            hash.Add(Cells.Select(cell => cell.Point).ToArray());
            Perimeter.MD5HashAppend(hash);
        }

        /// <summary>
        /// Generate face and cell matches for two meshes of similar size. 
        /// </summary>
        /// <param name="meshA"></param>
        /// <param name="meshB"></param>
        /// <param name="faceMatches"> Output bool indicates if directions are aligned. </param>
        /// <param name="cellMatches"></param>
        public static void CompareMeshes(Mesh meshA, Mesh meshB, ref Tuple<int, bool>[] faceMatches, ref int[] cellMatches) {
            // The union of both extents is grown by one percent so midpoints on the outer edge
            // still fall inside the shared index.
            Extent aVisualExt = meshA.Extent.Union(meshB.Extent);
            Extent ext = aVisualExt.RatioAroundCenter(1.01);
            // The stricter of the two meshes' length tolerances decides when endpoints count as
            // the same point.
            double tol = System.Math.Min(meshA.LengthTolerance, meshB.LengthTolerance);
            // A faces left unmatched keep a null entry, which the cell pass below reads as
            // unmatched. The cell result is sized to mesh A's real cells only.
            faceMatches = new Tuple<int, bool>[meshA.FaceCount];
            cellMatches = new int[meshA.NonVirtualCellCount];

            // Lambdas cannot capture ref parameters, so the arrays are copied to locals first;
            // both locals refer to the same arrays as the outputs.
            Tuple<int, bool>[] faceMatchesLocal = faceMatches;
            int[] cellMatchesLocal = cellMatches;

            // One index holds face midpoints from both meshes, tagged true for A and false for B,
            // so a match is only sought among faces whose midpoints share a bin.
            SpatialIndex<Tuple<bool, int>> faceSpIdx = new SpatialIndex<Tuple<bool, int>>(ext, 4096);
            for (int f = 0; f <= meshA.Faces.Count - 1; f++) {
                faceSpIdx.Add(meshA.FaceSegment(f).Midpoint(), new Tuple<bool, int>(true, f));
            }

            for (int f = 0; f <= meshB.Faces.Count - 1; f++) {
                faceSpIdx.Add(meshB.FaceSegment(f).Midpoint(), new Tuple<bool, int>(false, f));
            }

            // Each bin is handled on its own thread and compares only its own entries, so two
            // faces whose midpoints fall in different bins are never paired.
            System.Threading.Tasks.Parallel.For(0, faceSpIdx.Bins.Length, (binIdx) => {
                List<Tuple<bool, int>> faces = faceSpIdx.Bins[binIdx];
                if (faces.IsNullOrEmpty()) { return; }
                // Positions within this bin of B faces already paired, so one B face is given to
                // at most one A face in the bin.
                HashSet<int> wasMatched = new HashSet<int>();
                for (int i = 0; i <= faces.Count - 1; i++) {
                    Tuple<bool, int> face = faces[i];
                    if (face.Item1 == false) { continue; }
                    int faIdx = face.Item2;
                    Face faceA = meshA.Faces[faIdx];
                    Point aStart = meshA.FacePoints[faceA.fpA].Point;
                    Point aEnd = meshA.FacePoints[faceA.fpB].Point;

                    // Only entries after the A face in the bin list are tried, and the first B
                    // face that passes a test wins.
                    for (int j = i + 1; j < faces.Count; j++) {
                        Tuple<bool, int> faceB = faces[j];
                        if (faceB.Item1 == true) { continue; }
                        if (wasMatched.Contains(j)) { continue; }
                        int fbIdx = faceB.Item2;
                        Face face2 = meshB.Faces[fbIdx];
                        Point bStart = meshB.FacePoints[face2.fpA].Point;
                        Point bEnd = meshB.FacePoints[face2.fpB].Point;
                        // Identical endpoints in the same order are an aligned match, with no
                        // tolerance involved.
                        if (aStart.EqualXY(bStart) && aEnd.EqualXY(bEnd)) {
                            wasMatched.Add(j);
                            faceMatchesLocal[faIdx] = new Tuple<int, bool>(fbIdx, true);
                            break;
                        }
                        // d1 and d4 compare like ends and d2 and d3 compare crossed ends. With tol
                        // 0.1, A from (0,0) to (10,0) and B from (10,0.05) to (0,0.02) give d2 =
                        // 0.02 and d3 = 0.05, so they match as reversed (false).
                        double d1 = aStart.DistanceTo(bStart);
                        double d2 = aStart.DistanceTo(bEnd);
                        double d3 = aEnd.DistanceTo(bStart);
                        double d4 = aEnd.DistanceTo(bEnd);
                        if ((d1 < tol) && (d4 < tol)) {
                            wasMatched.Add(j);
                            faceMatchesLocal[faIdx] = new Tuple<int, bool>(fbIdx, true);
                            break;
                        }
                        if ((d2 < tol) && (d3 < tol)) {
                            wasMatched.Add(j);
                            faceMatchesLocal[faIdx] = new Tuple<int, bool>(fbIdx, false);
                            break;
                        }
                    }
                }
            });

            // If all of a cell's faces were matched, make it a cell match for B
            Parallel.SmartFor(meshA.NonVirtualCellCount, (start, fin) => {
                // The loop treats fin as inclusive, covering each index from start through fin.
                for (int c = start; c <= fin; c++) {
                    Cell cell = meshA.Cells[c];
                    //The sign helps us decide wether to use the B Left or B Right/Outside cell neighbor from B
                    bool allFacesMatched = true;
                    // int.MinValue marks that no B cell has been chosen yet for this A cell.
                    int bCell = int.MinValue;
                    foreach (int fIdx in cell.Faces) {
                        Tuple<int, bool> faceMatchB = faceMatchesLocal[fIdx];
                        if (faceMatchB == null) { allFacesMatched = false; break; }
                        Face faceA = meshA.Faces[fIdx];
                        Face faceB = meshB.Faces[faceMatchB.Item1];
                        int cellLeft, cellRtOut;
                        // For an aligned face, B's cellA lies on the same side as A's cellA; for a
                        // reversed face the two B sides swap.
                        if (faceMatchB.Item2) {
                            cellLeft = faceB.cellA;
                            cellRtOut = faceB.cellB;
                        } else {
                            cellLeft = faceB.cellB;
                            cellRtOut = faceB.cellA;
                        }
                        // Picks the B cell on the same side as cell c. Every face must point to
                        // the same B cell: if cell 5's faces 10, 11 and 12 all lead to B cell 7,
                        // cell 5 maps to 7. One unmatched face or any disagreement gives -1.
                        if (faceA.cellA == c) {
                            if (bCell == int.MinValue) {
                                bCell = cellLeft;
                            } else {
                                if (bCell == cellLeft) { continue; }
                                allFacesMatched = false;
                                break;
                            }
                        } else {
                            if (bCell == int.MinValue) {
                                bCell = cellRtOut;
                            } else {
                                if (bCell != cellRtOut) {
                                    allFacesMatched = false;
                                    break;
                                }
                            }
                        }
                    }
                    if (allFacesMatched) {
                        cellMatchesLocal[c] = bCell;
                    } else {
                        cellMatchesLocal[c] = -1;
                    }
                }
            });
        }

        /// <summary>
        /// Complete and several non-fatal states are readable. Missing points, too few cells,
        /// points outside the perimeter and duplicates are not. A perimeter connection error
        /// depends on FatalPerimeterError, and any unlisted state is unreadable.
        /// ComputeCellSpatialIndex relies on this.
        /// </summary>
        public bool IsReadable {
            get {
                switch (MeshCompletionState) {
                    case MeshStatus.Complete: return true;
                    case MeshStatus.FewerThanMinPerimeterPoints: return false;
                    case MeshStatus.FewerThanMinNumCells: return false;
                    case MeshStatus.PointsOutsidePerimeter: return false;
                    case MeshStatus.DuplicatePoints: return false;
                    case MeshStatus.FacePerimeterConnectionError: return !FatalPerimeterError;
                    case MeshStatus.MaxFacesPerCellExceeded: return true;
                    case MeshStatus.CellAreaTotalError: return true;
                    case MeshStatus.DisconnectedGraphs: return true;
                    case MeshStatus.MinFaceLenError: return true;
                }
                return false;
            }
        }

        /// <summary>
        /// A cell with exactly one face is virtual. Negative indexes (such as -1 for no cell)
        /// return false, and indexes past the end throw.
        /// </summary>
        public bool CellIsVirtual(int cIdx) {
            if (cIdx < 0) { return false; }
            if (Cells[cIdx].Faces.Count == 1) { return true; }
            return false;
        }

        /// <summary>
        /// A cell is on the perimeter if it is virtual itself or any of its faces lies on the
        /// perimeter by FaceIsPerimeter.
        /// </summary>
        public bool CellIsPerimeter(int cIdx) {
            Cell c = Cells[cIdx];
            if (c.Faces.Count == 1) { return true; }
            foreach (int f in c.Faces) {
                if (FaceIsPerimeter(f)) { return true; }
            }
            return false;
        }

        /// <summary>
        /// Returns the null extent when the cell index is past the end or the cell has no faces,
        /// since CellPolygonPoints returns null then.
        /// </summary>
        public Extent CellExtent(int c) {
            List<Point> pts = CellPolygonPoints(c);
            if (pts == null) { return Vectors.Extent.NullExtent; }
            return pts.ComputeExtent();
        }

        public Polygon CellPolygon(int c) { return new Polygon(CellPolygonPoints(c)); }
        public Polyline CellPolyline(int c) { return new Polyline(CellPolygonPoints(c)); }
        public double CellPolygonArea(int c) { return CellPolygon(c)?.Area ?? 0; }

        /// <summary>
        /// Yields each face's pieces in the face's stored fpA-to-fpB direction, whichever side the
        /// cell is on, so the pieces are not laid out as one oriented ring.
        /// </summary>
        public IEnumerable<Segment> CellSegments(int c) {
            foreach (int fIdx in Cells[c].Faces) {
                foreach (Segment s in FaceSegments(fIdx)) { yield return s; }
            }
        }

        /// <summary>
        /// Eager form of CellSegments. A face with two internal points adds three segments: fpA to
        /// the first internal point, first to second, and second to fpB.
        /// </summary>
        public List<Segment> CellSegmentList(int c) {
            List<Segment> retn = new List<Segment>();
            Cell cell = Cells[c];
            for (int i = 0; i < cell.Faces.Count; i++) {
                int fIdx = cell.Faces[i];
                Face face = Faces[fIdx];
                Segment newSegment;
                newSegment.A = FacePoints[face.fpA].Point;
                if (face.InternalPoints == null || face.InternalPoints.Count == 0) {
                    newSegment.B = FacePoints[face.fpB].Point;
                    retn.Add(newSegment);
                } else {
                    newSegment.B = face.InternalPoints[0];
                    retn.Add(newSegment);
                    for (int j = 0; j < face.InternalPoints.Count - 1; j++) {
                        newSegment.A = face.InternalPoints[j];
                        newSegment.B = face.InternalPoints[j + 1];
                        retn.Add(newSegment);
                    }
                    newSegment.A = face.InternalPoints.Last();
                    newSegment.B = FacePoints[face.fpB].Point;
                    retn.Add(newSegment);
                }
            }
            return retn;
        }

        /// <summary>
        /// Returns null for an index past the end or a faceless cell. A one-face cell is traced out
        /// and back, so internal points p1, p2 give A, p1, p2, B, p2, p1. Otherwise faces are
        /// walked in list order, forward when the cell is cellA and backward otherwise. Only the
        /// first face adds its starting point, since each later face begins where the previous one
        /// ended.
        /// </summary>
        private List<Point> CellPolygonPoints(int c) {
            if (c >= Cells.Length) { return null; }
            Cell cell = Cells[c];
            List<Point> retn = new List<Point>();
            if (cell.Faces == null || cell.Faces.Count == 0) { return null; }
            if (cell.Faces.Count == 1) {
                Face face = Faces[cell.Faces[0]];
                retn.Add(new Point(FacePoints[face.fpA].Point));
                if (face.InternalPoints != null) { retn.AddRange(face.InternalPoints); }
                retn.Add(new Point(FacePoints[face.fpB].Point));
                if (face.InternalPoints != null) { retn.AddRange(Enumerable.Reverse(face.InternalPoints)); }
                return retn;
            }
            for (int i = 0; i < cell.Faces.Count; i++) {
                Face face = Faces[cell.Faces[i]];
                // On the cellA side the face is read fpA to fpB; on the other side it is read fpB
                // back to fpA.
                if (c == face.cellA) {
                    if (i == 0) { retn.Add(new Point(FacePoints[face.fpA].Point)); }
                    if (face.InternalPoints != null) { retn.AddRange(face.InternalPoints); }
                    retn.Add(new Point(FacePoints[face.fpB].Point));
                } else {
                    if (i == 0) {
                        // A first face with no fpB is skipped entirely, so the ring starts with
                        // the next face.
                        if (face.fpB == -1) { continue; }
                        retn.Add(new Point(FacePoints[face.fpB].Point));
                    }
                    if (face.InternalPoints != null) { retn.AddRange(Enumerable.Reverse(face.InternalPoints)); }
                    if (face.fpA != -1) { retn.Add(new Point(FacePoints[face.fpA].Point)); }
                }
            }
            // Reversing the walk flips the ring's direction, so the first face's start point ends
            // up last.
            retn.Reverse();
            return retn;
        }

        /// <summary>
        /// Same walk as CellPolygonPoints, but faces read from the cellB side add no internal
        /// points, and there is no null or -1 handling.
        /// </summary>
        public List<Point> CellPoints(int c) {
            Cell cell = Cells[c];
            List<Point> retn = new List<Point>();
            if (cell.Faces.Count == 1) {
                Face face = Faces[cell.Faces[0]];
                retn.Add(new Point(FacePoints[face.fpA].Point));
                if (face.InternalPoints != null) { retn.AddRange(face.InternalPoints); }
                retn.Add(new Point(FacePoints[face.fpB].Point));
                if (face.InternalPoints != null) { retn.AddRange(Enumerable.Reverse(face.InternalPoints)); }
                return retn;
            }
            for (int i = 0; i < cell.Faces.Count; i++) {
                Face face = Faces[cell.Faces[i]];
                if (c == face.cellA) {
                    if (i == 0) { retn.Add(new Point(FacePoints[face.fpA].Point)); }
                    if (face.InternalPoints != null) { retn.AddRange(face.InternalPoints); }
                    retn.Add(new Point(FacePoints[face.fpB].Point));
                } else {
                    if (i == 0) { retn.Add(new Point(FacePoints[face.fpB].Point)); }
                    retn.Add(new Point(FacePoints[face.fpA].Point));
                }
            }
            retn.Reverse();
            return retn;
        }

        /// <summary>
        /// Sums point counts over every cell polygon, virtual cells included.
        /// </summary>
        public int CellPolygonTotalPoints() {
            int ct = 0;
            for (int c = 0; c < Cells.Length; c++) { ct += CellPolygon(c).Count; }
            return ct;
        }

        /// <summary>
        /// Same sum over real cells only, indexes 0 to NonVirtualCellCount - 1.
        /// </summary>
        public int NonVirtualCellPolygonTotalPoints() {
            int ct = 0;
            for (int c = 0; c <= NonVirtualCellCount - 1; c++) {
                ct += CellPolygon(c).Count;
            }
            return ct;
        }

        /// <summary>
        /// Gathers the cells on both sides of every face that touches any corner of cell c. The
        /// result includes c itself, and includes -1 when such a face has no cell on one side.
        /// Virtual cells are rejected up front.
        /// </summary>
        public List<int> ConnectedCells(int c) {
            if (CellIsVirtual(c)) { throw new NotSupportedException("Cell cannot be virtual"); }
            HashSet<int> cells = new HashSet<int>();
            foreach (int fpIdx in CellFacePoints(c)) {
                FacePoint fp = FacePoints[fpIdx];
                cells.UnionWith(fp.Faces.Select(f => Faces[f].cellA));
                cells.UnionWith(fp.Faces.Select(f => Faces[f].cellB));
            }
            return cells.ToList();
        }

        /// <summary>
        /// Returns cellA if the face starts at the face point and cellB if it ends there. A face
        /// that doesn't touch the point throws.
        /// </summary>
        public int CellCCWOfFace(int fpIdx, int fIdx) {
            FacePoint fp = FacePoints[fpIdx];
            Face f = Faces[fIdx];
            if (f.fpA == fpIdx) { return f.cellA; }
            if (f.fpB == fpIdx) { return f.cellB; }
            throw new Exception("Face/Facepoint disagreement");
        }

        /// <summary>
        /// Returns the first face at the point that starts there with cellB equal to cIdx, or ends
        /// there with cellA equal to cIdx; -1 if none qualifies.
        /// </summary>
        public int FaceCCWOfCell(int fpIdx, int cIdx) {
            var fp = FacePoints[fpIdx];
            foreach (int fIdx in fp.Faces) {
                Face f = Faces[fIdx];
                if (f.fpA == fpIdx) {
                    if (f.cellB != cIdx) { continue; }
                    return fIdx;
                }
                if (f.fpB != fpIdx) { continue; }
                if (f.cellA != cIdx) { continue; }
                return fIdx;
            }
            return -1;
        }

        public List<Point> FacePointLocations() { return FacePoints.Select(fp => fp.Point).ToList(); }

        /// <summary>
        /// For each face at the point, takes cellA if the face ends there and cellB otherwise.
        /// Perimeter points also get the cellB of the last listed face. Entries can be -1 or
        /// virtual cells, and can repeat.
        /// </summary>
        public List<int> GetCellsAroundFacepoint(int fp) {
            List<int> faces = FacePoints[fp].Faces.ToList();
            List<int> cells = new List<int>();
            foreach (int fa in faces) {
                if (Faces[fa].fpB == fp) {
                    cells.Add(Faces[fa].cellA);
                } else {
                    cells.Add(Faces[fa].cellB);
                }
            }
            if (FacePointIsPerimeter(fp)) { cells.Add(Faces[faces.Last()].cellB); }
            return cells;
        }

        /// <summary>
        /// Only cellB is examined: a point is on the perimeter when any attached face has no cellB
        /// or a virtual cellB. A point with no faces is not on the perimeter.
        /// </summary>
        public bool FacePointIsPerimeter(int fp) {
            FacePoint fpt = FacePoints[fp];
            if (fpt.Faces.IsNullOrEmpty()) { return false; }
            foreach (int fIdx in fpt.Faces) {
                int c = Faces[fIdx].cellB;
                if (c == -1) { return true; }
                if (CellIsVirtual(c)) { return true; }
            }
            return false;
        }

        /// <summary>
        /// Measures straight distance between face ends, ignoring internal points. It returns the
        /// face index, its position in the point's face list and its length. Ties keep the earlier
        /// face; a point with no faces gives -1 and double.MaxValue.
        /// </summary>
        public int SmallestAdjacentFace(int fpIdx, out int fpLocalIdx, out double faceLen) {
            double minDist = double.MaxValue;
            int minFaceIdx = -1;
            fpLocalIdx = -1;
            FacePoint fp = FacePoints[fpIdx];
            for (int i = 0; i < fp.Faces.Count; i++) {
                int fIdx = fp.Faces[i];
                Face f = Faces[fIdx];
                FacePoint otherFp = FacePoints[f.OtherFacepoint(fpIdx)];
                double d = fp.Point.DistanceTo(otherFp.Point);
                if (d < minDist) {
                    minFaceIdx = fIdx;
                    fpLocalIdx = i;
                    minDist = d;
                }
            }
            faceLen = minDist;
            return minFaceIdx;
        }

        /// <summary>
        /// Straight-line average over the attached faces; a point with no faces divides 0.0 by zero
        /// and returns NaN.
        /// </summary>
        public double AverageFaceLengthAroundFacepoint(int fpIdx) {
            double len = 0;
            FacePoint fp = FacePoints[fpIdx];
            foreach (int fIdx in fp.Faces) {
                Face f = Faces[fIdx];
                FacePoint otherFp = FacePoints[f.OtherFacepoint(fpIdx)];
                len += fp.Point.DistanceTo(otherFp.Point);
            }
            return len / fp.Faces.Count;
        }

        /// <summary>
        /// Tests both ends of every face in the cell, so shared corners are measured twice. A
        /// strict comparison keeps the earlier point on ties; a faceless cell gives -1 and
        /// double.MaxValue.
        /// </summary>
        public int NearestFacePointInCell(int c, Point point, out double fpDistance) {
            Cell cell = Cells[c];
            fpDistance = double.MaxValue;
            int retn = -1;
            double tmp;
            foreach (int fIdx in cell.Faces) {
                if (retn == -1) {
                    retn = Faces[fIdx].fpA;
                    fpDistance = point.DistanceTo(FacePoints[Faces[fIdx].fpA].Point);
                } else {
                    tmp = point.DistanceTo(FacePoints[Faces[fIdx].fpA].Point);
                    if (fpDistance > tmp) {
                        retn = Faces[fIdx].fpA;
                        fpDistance = tmp;
                    }
                }
                tmp = point.DistanceTo(FacePoints[Faces[fIdx].fpB].Point);
                if (fpDistance > tmp) {
                    retn = Faces[fIdx].fpB;
                    fpDistance = tmp;
                }
            }
            return retn;
        }

        /// <summary>
        /// One face point per face, taken by GetFPPrev for this cell, so the list runs parallel to
        /// the cell's face list.
        /// </summary>
        public List<int> CellFacePoints(int cIdx) {
            List<int> fpCw = new List<int>();
            Cell c = Cells[cIdx];
            for (int i = 0; i < c.Faces.Count; i++) {
                Face f = Faces[c.Faces[i]];
                fpCw.Add(f.GetFPPrev(cIdx));
            }
            return fpCw;
        }

        /// <summary>
        /// Same result written into a caller buffer, which must hold at least as many slots as the
        /// cell has faces; slots past that are left untouched.
        /// </summary>
        public void CellFacePoints(int cIdx, int[] fpOut) {
            Cell c = Cells[cIdx];
            for (int i = 0; i < c.Faces.Count; i++) {
                Face f = Faces[c.Faces[i]];
                fpOut[i] = f.GetFPPrev(cIdx);
            }
        }

        /// <summary>
        /// Changes the shared Face object in place.
        /// </summary>
        public void SetFaceMinElevation(int f, float value) {
            Faces[f].MinimumElevation = value;
        }

        /// <summary>
        /// No cell on side B (-1) means perimeter and int.MinValue means not perimeter; otherwise
        /// the face is on the perimeter only when cellB is a virtual cell.
        /// </summary>
        public bool FaceIsPerimeter(int f) {
            int c = Faces[f].cellB;
            if (c == -1) { return true; }
            if (c == Int32.MinValue) { return false; }
            Cell cell = Cells[c];
            return cell.Faces.Count == 1;
        }

        /// <summary>
        /// Straight segment between the two ends; internal points are ignored.
        /// </summary>
        public Segment FaceSegment(int fIdx) {
            Face face = Faces[fIdx];
            return new Segment(FacePoints[face.fpA].Point, FacePoints[face.fpB].Point);
        }

        public Point FaceMidPoint(int fIdx) {
            Face face = Faces[fIdx];
            return Segment.Midpoint(FacePoints[face.fpA].Point, FacePoints[face.fpB].Point);
        }

        /// <summary>
        /// Straight end-to-end distance; FacePolylineLength below follows the internal points too.
        /// </summary>
        public double FaceSimpleLength(int f) {
            Face face = Faces[f];
            FacePoint fpA = FacePoints[face.fpA];
            return fpA.Point.DistanceTo(FacePoints[face.fpB].Point);
        }

        /// <summary>
        /// Builds the face polyline with its internal points and measures its full length.
        /// </summary>
        public double FacePolylineLength(int f) {
            return Polyline.CreateWithBuffer(PointsOnFace(f)).ComputeLength();
        }

        /// <summary>
        /// Lazy form of the face pieces, in fpA-to-fpB order, with the same split as
        /// CellSegmentList.
        /// </summary>
        public IEnumerable<Segment> FaceSegments(int f) {
            Face face = Faces[f];
            Segment newSegment;
            newSegment.A = FacePoints[face.fpA].Point;
            if (face.InternalPoints == null || face.InternalPoints.Count == 0) {
                newSegment.B = FacePoints[face.fpB].Point;
                yield return newSegment;
            } else {
                newSegment.B = face.InternalPoints[0];
                yield return newSegment;
                for (int j = 0; j < face.InternalPoints.Count - 1; j++) {
                    newSegment.A = face.InternalPoints[j];
                    newSegment.B = face.InternalPoints[j + 1];
                    yield return newSegment;
                }
                newSegment.A = face.InternalPoints.Last();
                newSegment.B = FacePoints[face.fpB].Point;
                yield return newSegment;
            }
        }

        /// <summary>
        /// Full face path from fpA through any internal points to fpB.
        /// </summary>
        public Polyline FacePolyline(int f) {
            Polyline retn = new Polyline();
            Face face = Faces[f];
            retn.Add(FacePoints[face.fpA].Point);
            if (!face.InternalPoints.IsNullOrEmpty()) { retn.AddRange(face.InternalPoints); }
            retn.Add(FacePoints[face.fpB].Point);
            return retn;
        }

        /// <summary>
        /// Snaps both ends of the line to their nearest face points by scanning all points. It then
        /// walks the face graph: from the current point it moves to the neighbor whose projection
        /// onto the line lies further along and closest to that neighbor. Each step records the
        /// face and whether it was crossed from fpA to fpB. An empty line gives an empty list.
        /// </summary>
        public List<Tuple<int, bool>> FacesAlongPolyline(Polyline pline) {
            var retn = new List<Tuple<int, bool>>();
            if (pline.PointCount == 0) { return retn; }
            Point pt1 = pline.First();
            Point pt2 = pline.Last();

            //Determine FacePoints closest Point A and B
            int start = 0;
            int end = 0;
            double dist = double.MaxValue;
            double dist2 = double.MaxValue;
            for (int i = 0; i <= FacePointCount - 1; i++) {
                Point pt = FacePoints[i].Point;
                double d = pt.DistanceTo(pt1);
                if (d < dist) {
                    start = i;
                    dist = d;
                }
                d = pt.DistanceTo(pt2);
                if (d < dist2) {
                    end = i;
                    dist2 = d;
                }
            }
            // Line position of the last step, as segment index plus fraction; the walk starts at
            // the line's beginning.
            int currFp = start;
            int lastSegIdx = 0;
            double lastSegFrac = 0;

            while (true) {
                int nextFp = 0;
                int nextSegIdx = 0;
                double nextSegFrac = 0.0; // Fraction along segment
                Face nextFace = null;
                int fIdx = 0;
                double currSegDist = double.MaxValue;

                FacePoint checkFp = FacePoints[currFp];
                for (int i = 0; i < checkFp.Faces.Count; i++) {
                    int tmpFIdx = checkFp.Faces[i];
                    Face tmpFace = Faces[tmpFIdx];
                    int otherFpIdx = tmpFace.OtherFacepoint(currFp);
                    Point otherFp = FacePoints[otherFpIdx].Point;
                    PointOnPolyline ptOnPl = pline.NearestPointOnPolyline(otherFp);
                    // Moves must go strictly forward along the line. If the last step was at
                    // segment 2, fraction 0.4, a point projecting to that same spot is skipped and
                    // one at fraction 0.5 is allowed. Since a point's projection never changes, no
                    // face point is visited twice, so the walk always ends.
                    if (ptOnPl.SegmentIndex < lastSegIdx || (ptOnPl.SegmentIndex == lastSegIdx && ptOnPl.Fraction <= lastSegFrac)) { continue; }
                    double d = ptOnPl.Point.DistanceTo(otherFp);
                    // Written as a negated less-than so a NaN distance is also rejected.
                    if (!(d < currSegDist)) { continue; }
                    currSegDist = d;
                    nextSegIdx = ptOnPl.SegmentIndex;
                    nextSegFrac = ptOnPl.Fraction;
                    nextFp = otherFpIdx;
                    fIdx = tmpFIdx;
                    nextFace = tmpFace;
                }
                // No neighbor moves forward along the line, so the walk stops short of the end
                // point.
                if (currSegDist == double.MaxValue) { break; }

                // True means the face was crossed in its stored fpA-to-fpB direction.
                if (nextFace.fpA == currFp) {
                    retn.Add(new Tuple<int, bool>(fIdx, true));
                } else {
                    retn.Add(new Tuple<int, bool>(fIdx, false));
                }

                currFp = nextFp;
                lastSegIdx = nextSegIdx;
                lastSegFrac = nextSegFrac;
                // Reaching the point nearest the line's end finishes the walk.
                if (currFp == end) { break; }
            }
            return retn;
        }

        /// <summary>
        /// Returns an empty list when there is no perimeter or the line misses it, and null when
        /// clipping yields nothing. Otherwise it walks each clipped piece and keeps a face only the
        /// first time it appears, with that first direction.
        /// </summary>
        public List<Tuple<int, bool>> FacesAlongPolyline_Clipped(Polyline pline) {
            var retn = new List<Tuple<int, bool>>();
            //Easy way - clip polylines that cross perimeters and then massively merge all the segments in order at the end
            if (Perimeter == null || !Perimeter.ContainsOrIntersects(pline)) { return retn; }
            List<Polyline> clippedPolylines = Perimeter.ClipPolyline(pline);
            if (clippedPolylines.IsNullOrEmpty()) { return null; }
            var lookup = new HashSet<int>();
            foreach (var pl in clippedPolylines) {
                foreach (Tuple<int, bool> fIdx in FacesAlongPolyline(pl)) {
                    if (lookup.Contains(fIdx.Item1) == false) {
                        retn.Add(fIdx);
                        lookup.Add(fIdx.Item1);
                    }
                }
            }
            return retn;
        }

        public List<ProfileFaceRange> PerimeterFacesAlongPolyline(Polyline pline, out Polyline magnetizedPline) {
            //Step 1, find start and end using perimeter's nearest point calcs
            //note that extending the polyline past the end of the perimeter is a little bit iffy, since they might be different things
            //but that _shouldn't_ break anything downstream... anything wild happens we might need to clip one of the extents
            //to align them with no overhang

            int startFidx = NearestPerimeterFace(pline.First(), out var startPtOnPline);
            // Projects the line's start, middle and end onto the perimeter and finds the nearest
            // perimeter face to each; the middle projection decides the direction of travel.
            int middleFidx = NearestPerimeterFace(pline.MidPointOnPolyline().Point, out var middlePtOnPline);
            int endFidx = NearestPerimeterFace(pline.Last(), out var endPtOnPline);

            //We will not promise that the line is directed towards the perimeter, so check and see if we are flowing
            //counter-clockwise with respect to our perimeter
            bool isCCW = Perimeter.IsPointBetweenCCW(startPtOnPline, middlePtOnPline, endPtOnPline) == false;

            // isCCW is set when Perimeter.IsPointBetweenCCW reports the middle projection is not
            // between the other two. Then the subsection is taken end to start and reversed. Given
            // that Subsection runs from its first argument to its second, both branches yield a
            // line ordered from the start projection onward.
            if (isCCW) {
                //Perimeter is already generally flowing clock wise, so we can use it as is
                magnetizedPline = Perimeter.Subsection(endPtOnPline, startPtOnPline);
                magnetizedPline.Reverse();
            } else {
                //Perimeter is already generally flowing counter clockwise... we need to swap around our start and end points
                magnetizedPline = Perimeter.Subsection(startPtOnPline, endPtOnPline);
            }

            // Each range holds a face, its endpoints in travel order, and its start and end
            // stations along magnetizedPline.
            List<ProfileFaceRange> fIdxList = new List<ProfileFaceRange>();

            //Special situation, find difference along the correct face, schedule next
            int nextFIdx, fpA, fpB;
            // Orients the first face for the direction of travel. The next face is the last
            // (isCCW) or first face listed at the far end, so this depends on each point's face
            // list order.
            Face firstFace = Faces[startFidx];
            if (isCCW) {
                fpA = firstFace.fpB;
                fpB = firstFace.fpA;
                nextFIdx = FacePoints[fpB].Faces.Last();
            } else {
                fpA = firstFace.fpA;
                fpB = firstFace.fpB;
                nextFIdx = FacePoints[fpB].Faces.First();
            }

            // All three projections on one face: a single range is returned for it.
            if (startFidx == endFidx && startFidx == middleFidx) {
                //This happens in the weird case where there's only one face along the perimeter
                //In this case we need to subsection the face polyline to get start = 0 and end = subsectionlength
                var fPline = FacePolyline(startFidx);
                if (isCCW) { fPline.Reverse(); }
                PointOnPolyline pt = fPline.NearestPointOnPolyline(magnetizedPline.First());
                // The start is minus the distance from the face start to the projection of the
                // line's first point, and the end is the whole face length. A face 30 long with
                // the projection 12 along gives (-12, 30).
                double len = -1 * fPline.DistanceAlong(pt);
                double fullLen = fPline.ComputeLength();
                fIdxList.Add(new ProfileFaceRange(startFidx, fpA, fpB, len, fullLen));
                return fIdxList;
            }

            //Normal situation
            PointOnPolyline nextAlongPerim = magnetizedPline.NearestPointOnPolyline(FacePoints[fpB].Point);
            double max = magnetizedPline.DistanceAlong(nextAlongPerim);
            double min = max - FacePolylineLength(startFidx);
            fIdxList.Add(new ProfileFaceRange(startFidx, fpA, fpB, min, max));

            // Counts steps so that a walk that never reaches the end face stops after FaceCount
            // steps.
            int loopCt = 0;
            do {
                //check stop
                if (nextFIdx == endFidx) { break; }
                // A middle face gets stations from projecting both its ends onto magnetizedPline.
                Face curr = Faces[nextFIdx];
                int fpNext = -1;
                if (isCCW) {
                    fpA = curr.fpB;
                    fpB = curr.fpA;
                    fpNext = FacePoints[fpB].Faces.Last();
                } else {
                    fpA = curr.fpA;
                    fpB = curr.fpB;
                    fpNext = FacePoints[fpB].Faces.First();
                }
                PointOnPolyline currPtA = magnetizedPline.NearestPointOnPolyline(FacePoints[fpA].Point);
                PointOnPolyline currPtB = magnetizedPline.NearestPointOnPolyline(FacePoints[fpB].Point);
                fIdxList.Add(new ProfileFaceRange(nextFIdx, fpA, fpB, magnetizedPline.DistanceAlong(currPtA), magnetizedPline.DistanceAlong(currPtB)));
                nextFIdx = fpNext;
                if (nextFIdx == endFidx) { break; }
                loopCt++;
            } while (loopCt <= FaceCount);
            // The walk passed the step limit without reaching the end face, so the result is null.
            if (loopCt > FaceCount) { return null; }

            // The last face starts at the projection of its near end and spans its full length, so
            // its end station can run past the end of magnetizedPline.
            Face lastFace = Faces[endFidx];
            int fpCurrA, fpCurrB;
            if (isCCW) {
                fpCurrA = lastFace.fpB;
                fpCurrB = lastFace.fpA;
            } else {
                fpCurrA = lastFace.fpA;
                fpCurrB = lastFace.fpB;
            }
            PointOnPolyline currPtALastf = magnetizedPline.NearestPointOnPolyline(FacePoints[fpCurrA].Point);
            double minLast = magnetizedPline.DistanceAlong(currPtALastf);
            double maxLast = FacePolylineLength(endFidx) + minLast;
            fIdxList.Add(new ProfileFaceRange(endFidx, fpCurrA, fpCurrB, minLast, maxLast));
            return fIdxList;
        }

        /// <summary>
        /// Projects the point onto the perimeter, then tests only perimeter faces near that
        /// projection in the face index. It keeps the face closest to the projected point and stops
        /// early once one is within a negligible distance. Returns -1 if no perimeter face is
        /// nearby.
        /// </summary>
        private int NearestPerimeterFace(Point pt, out PointOnPolyline ptOnPoly) {
            ptOnPoly = Perimeter.NearestPointOnPolyline(pt);
            var tmp = GetFaceSpatialIndex();
            int minFace = -1;
            double min = double.MaxValue;
            foreach (int fIdx in tmp.GetElements(ptOnPoly.Point)) {
                if (FaceIsPerimeter(fIdx) == false) { continue; }
                FacePolyline(fIdx).NearestPointOnPolyline(ptOnPoly.Point, out var localDist);
                if (localDist < min) {
                    min = localDist;
                    minFace = fIdx;
                    if (localDist < 1.401298464324817E-45) { break; }
                }
            }
            return minFace;
        }

        /// <summary>
        /// Each segment's cell ranges are shifted by the total length of earlier segments, then all
        /// ranges are sorted by start station. With segments 10 and 5 long, a cell covering 6 to 10
        /// of the first and 0 to 2 of the second gives (6,10) and (10,12). With merging on, these
        /// join into (6,12).
        /// </summary>
        public List<ProfileCellRange> CellsUnderPolyline(Polyline polyline, bool mergeSplitSegments = true) {
            var retn = new List<ProfileCellRange>();
            double len = 0;
            for (int i = 0; i < polyline.SegmentCount; i++) {
                Segment s = polyline.Segments[i];
                foreach (ProfileCellRange pcr in CellsUnderSegment(s)) {
                    var outPcr = pcr;
                    outPcr.StationStart = pcr.StationStart + len;
                    outPcr.StationEnd = pcr.StationEnd + len;
                    retn.Add(outPcr);
                }
                len += s.Length;
            }
            // Sorting makes ranges of the same cell from neighboring segments adjacent before
            // merging.
            retn = retn.OrderBy(pcr => pcr.StationStart).ToList();
            //Merge CellRanges that separate b/t segments, which are their own individual clips
            if (mergeSplitSegments) {
                List<ProfileCellRange> retn2 = new List<ProfileCellRange>();
                // NaN means no merge run is open; otherwise it holds the start station of the open
                // run.
                double mergeStart = double.NaN;
                int lastCell = -1;
                for (int i = 0; i <= retn.Count - 1; i++) {
                    ProfileCellRange pcr = retn[i];
                    // A repeat of the previous cell opens a run from the previous entry's start
                    // and is left out of the output.
                    if (pcr.Cell == lastCell) {
                        if (double.IsNaN(mergeStart)) {
                            mergeStart = retn[i - 1].StationStart;
                        }
                        continue;
                    }
                    if (!double.IsNaN(mergeStart)) {
                        double mergeEnd = retn[i - 1].StationEnd;
                        // The run's first entry, already in the output, is widened to end where
                        // the last repeated entry ended.
                        retn2[retn2.Count - 1] = new ProfileCellRange(lastCell, mergeStart, mergeEnd);
                        mergeStart = double.NaN;
                    }

                    retn2.Add(pcr);
                    lastCell = pcr.Cell;
                }
                // A run still open at the end closes with the final range's end station.
                if (!double.IsNaN(mergeStart)) {
                    retn2[retn2.Count - 1] = new ProfileCellRange(lastCell, mergeStart, retn.Last().StationEnd);
                }
                retn = retn2;
            }
            return retn;
        }

        /// <summary>
        /// Checks candidates from the cell index, which holds only real cells, and returns the
        /// first polygon containing the point. A point on a shared edge goes to whichever candidate
        /// is listed first; -1 if none contains it.
        /// </summary>
        public int GetCell(Point pt) {
            foreach (int cIdx in GetCellSpatialIndex().GetElements(pt.X, pt.Y)) {
                if (CellPolygon(cIdx).Contains(pt)) { return cIdx; }
            }
            return -1;
        }

        /// <summary>
        /// Stations run from segment.A. A candidate cell holding both ends covers the whole
        /// segment. Otherwise the B-side fractions of its edge crossings, scaled by segment length,
        /// set the range: start inside gives 0 to the last crossing, end inside gives the first
        /// crossing to the end, neither gives first to last crossing. Length 10, start inside,
        /// crossing at 0.3 gives (0, 3).
        /// </summary>
        public List<ProfileCellRange> CellsUnderSegment(Segment segment) {
            var retn = new List<ProfileCellRange>();
            List<int> tmp = GetCellSpatialIndex().GetElements(segment, true);
            foreach (int cIdx in tmp) {
                Polygon cellPolygon = CellPolygon(cIdx);
                bool s = cellPolygon.Contains(segment.A);
                bool e = cellPolygon.Contains(segment.B);
                if (s & e) {
                    retn.Add(new ProfileCellRange(cIdx, 0, segment.Length));
                    continue;
                }
                List<LineIntersection> x = cellPolygon.GetAllIntersections(segment).ToList();
                // A cell that holds neither end and is never crossed adds no range.
                if (x == null || x.Count <= 0) { continue; }
                double minFrac = x.First().BIntersection.Fraction;
                double maxFrac = x.First().BIntersection.Fraction;
                for (int i = 1; i < x.Count; i++) {
                    minFrac = System.Math.Min(minFrac, x[i].BIntersection.Fraction);
                    maxFrac = System.Math.Max(maxFrac, x[i].BIntersection.Fraction);
                }
                double len = segment.Length;
                if (s) {
                    retn.Add(new ProfileCellRange(cIdx, 0, len * maxFrac));
                } else if (e) {
                    retn.Add(new ProfileCellRange(cIdx, len * minFrac, len));
                } else {
                    retn.Add(new ProfileCellRange(cIdx, len * minFrac, len * maxFrac));
                }
            }
            return retn.OrderBy(pcr => pcr.StationStart).ToList();
        }

        /// <summary>
        /// Distinct cells from both sides of the given faces; -1 appears when a face has no cell on
        /// a side.
        /// </summary>
        public List<int> UniqueCellsAroundFaces(List<int> uniqueFaces) {
            IEnumerable<int> fromA = uniqueFaces.Select(f => Faces[f].cellA);
            IEnumerable<int> fromB = uniqueFaces.Select(f => Faces[f].cellB);
            var retn = fromA.Concat(fromB).Distinct().ToList();
            return retn;
        }

        /// <summary>
        /// Same points as FacePolyline, returned as a plain list.
        /// </summary>
        public List<Point> PointsOnFace(int f) {
            List<Point> retn = new List<Point>();
            Face face = Faces[f];
            retn.Add(FacePoints[face.fpA].Point);
            if (face.InternalPoints != null) { retn.AddRange(face.InternalPoints); }
            retn.Add(FacePoints[face.fpB].Point);
            return retn;
        }

        /// <summary>
        /// Adds fpA, the internal points before the midside's segment, then the midside point.
        /// SegmentIndex 2 gives fpA, ip0, ip1, midside, since segment 2 runs from ip1 to ip2.
        /// </summary>
        public List<Point> PointsOnFaceBeforeMidside(Face face, FaceMidside mPt) {
            var pts = new List<Point>();
            pts.Add(FacePoints[face.fpA].Point);
            if (face.InternalPoints != null) {
                for (int i = 0; i < mPt.SegmentIndex; i++) {
                    pts.Add(face.InternalPoints[i]);
                }
            }
            pts.Add(mPt.Point);
            return pts;
        }

        /// <summary>
        /// Clears the caller's buffer for reuse, then adds the midside point, the internal points
        /// from its segment onward and fpB; together with the method above it covers the whole
        /// face, split at the midside.
        /// </summary>
        public void PointsOnFaceAfterMidside(Face face, FaceMidside mPt, PointCollection pts) {
            pts.Clear();
            pts.Add(new Point(mPt.Point.X, mPt.Point.Y));
            if (face.InternalPoints != null) {
                for (int i = mPt.SegmentIndex; i < face.InternalPoints.Count; i++) {
                    pts.Add(face.InternalPoints[i]);
                }
            }
            pts.Add(new Point(FacePoints[face.fpB].Point));
        }

        /// <summary>
        /// Distance is measured to the full face path; ties keep the earlier face, and a faceless
        /// cell gives -1 and double.MaxValue.
        /// </summary>
        public int NearestFaceInCell(int c, Point point, out double fDistance) {
            Cell cell = Cells[c];
            int retn = -1;
            fDistance = double.MaxValue;
            foreach (int fIdx in cell.Faces) {
                Polyline pl = FacePolyline(fIdx);
                double d = pl.DistanceToPoint(point);
                if (retn == -1 || d < fDistance) {
                    retn = fIdx;
                    fDistance = d;
                }
            }
            return retn;
        }

        /// <summary>
        /// Points are the real cell centers, then every face point offset by the real cell count.
        /// Each cell is fanned into one triangle per corner pair, joining its center to consecutive
        /// face points with wraparound, so a four-sided cell adds four triangles.
        /// </summary>
        public Tin ExportAsTIN() {
            List<Point> pts = new List<Point>(NonVirtualCellCount + FacePointCount);
            for (int i = 0; i < NonVirtualCellCount; i++) {
                pts.Add(Cells[i].Point);
            }
            for (int i = 0; i < FacePointCount; i++) {
                pts.Add(FacePoints[i].Point);
            }
            List<TriangleDefinition> triangles = new List<TriangleDefinition>();
            int offset = NonVirtualCellCount;
            for (int i = 0; i < NonVirtualCellCount; i++) {
                List<int> pointsOnCell = CellFacePoints(i);
                for (int j = 0; j < pointsOnCell.Count; j++) {
                    int fpa = pointsOnCell[j];
                    int fpb;
                    if (j == pointsOnCell.Count - 1) {
                        fpb = pointsOnCell[0];
                    } else {
                        fpb = pointsOnCell[j + 1];
                    }
                    triangles.Add(new TriangleDefinition(i, offset + fpa, offset + fpb));
                }
            }
            return Tin.RebuildAdjacencyInformation(pts, triangles);
        }

        /// <summary>
        /// Finds the first row at or above ws. The area is the previous row's area plus the width
        /// from InverseSlope times the rise above that row. If InverseSlope(1) is 50 for rows
        /// (0,100),(50,101) and ws is 100.5, the area is 25. Above the table, or for NaN ws, the
        /// face length is the width, extended from the last row.
        /// </summary>
        public static void ComputeFaceAreaAndTopWidth(float ws, float faceLength, StationElevationProfile areaTable, out double area, out double topWidth) {
            for (int i = 1; i < areaTable.Count; i++) {
                if (!(areaTable[i].Y >= ws)) { continue; }
                topWidth = areaTable.InverseSlope(i);
                area = areaTable[i - 1].X + topWidth * (ws - areaTable[i - 1].Y);
                return;
            }
            topWidth = faceLength;
            area = areaTable.Stations.Last() + topWidth * (ws - areaTable.Values.Last());
        }

        /// <summary>
        /// Interpolates linearly between the rows around ws: rows (10,100),(14,102) with ws 101
        /// give fraction 0.5 and 12. Above the table it returns the last value without extending.
        /// </summary>
        public static double ComputeFacePerimeter(float ws, PointCollection perimeterTable) {
            for (int i = 1; i < perimeterTable.Count; i++) {
                if (!(perimeterTable[i].Y >= ws)) { continue; }
                double frac = (ws - perimeterTable[i - 1].Y) / (perimeterTable[i].Y - perimeterTable[i - 1].Y);
                return perimeterTable[i - 1].X * (1 - frac) + perimeterTable[i].X * frac;
            }

            return perimeterTable.Last().X;
        }

        /// <summary>
        /// One midside per face, in face order.
        /// </summary>
        public FaceMidside[] ComputeFaceMidsides() {
            var retn = new FaceMidside[Faces.Count];
            for (int i = 0; i < Faces.Count; i++) { retn[i] = ComputeFaceMidside(i); }
            return retn;
        }

        /// <summary>
        /// Reads the stored station for the face.
        /// </summary>
        public float FaceCentroidDistance(int fidx) {
            return _faceCentroidStation[fidx];
        }

        /// <summary>
        /// Midpoint of the straight end-to-end segment, not of the curved face path.
        /// </summary>
        public Point FaceCentroidPoint(int fidx) {
            return FaceSegment(fidx).Midpoint();
        }

        /// <summary>
        /// For a face with a cell on both sides, the line between the two cell centers is
        /// intersected with the face path. The crossing is used only if it lies strictly between 5%
        /// and 95% of the face length; otherwise the midpoint by length is used. A crossing 0.5
        /// along a face 20 long (fraction 0.025) is rejected.
        /// </summary>
        public FaceMidside ComputeFaceMidside(int fIdx) {
            Face f = Faces[fIdx];
            Polyline fPline = FacePolyline(fIdx);
            PointOnPolyline midPt = PointOnPolyline.NullPointOnPolyline;
            var retn = new FaceMidside();
            if (f.cellA != -1 && f.cellB != -1) {
                Segment cSegment = new Segment(Cells[f.cellA].Point, Cells[f.cellB].Point);
                LineIntersection? x = fPline.GetFirstIntersection(cSegment);
                if (x != null) {
                    double fLen = fPline.ComputeLength();
                    double fract = fPline.DistanceAlong(x.Value.AIntersection) / fLen;
                    if (fract > 0.05 & fract < 0.95) {
                        midPt = x.Value.AIntersection;
                    }
                }
            }
            if (midPt.IsNull()) {
                midPt = fPline.MidPointOnPolyline();
            }
            retn.Point.X = midPt.Point.X;
            retn.Point.Y = midPt.Point.Y;
            retn.SegmentIndex = midPt.SegmentIndex;
            return retn;
        }

        /// <summary>
        /// Built once on first use from real cells only and shared by GetCell and
        /// CellsUnderSegment.
        /// </summary>
        public SpatialIndex<int> GetCellSpatialIndex() {
            return LazyThreadsafe<SpatialIndex<int>>.AllocateOnce(ref _cellSpatialIndex, _cellSpIdxLock, () => ComputeCellSpatialIndex(true));
        }

        /// <summary>
        /// An unreadable mesh gets the default index. Otherwise the bin count follows the cell
        /// count and each cell is added by its polygon.
        /// </summary>
        public SpatialIndex<int> ComputeCellSpatialIndex(bool skipVirtualCells) {
            if (!IsReadable) { return SpatialIndex<int>.DefaultSpatialIndex(); }
            var cellSpIdx = new SpatialIndex<int>(_extent, SpatialIndex.ReasonableBinCount(Cells.Length));
            if (skipVirtualCells) {
                for (int i = 0; i < Cells.Length; i++) {
                    if (CellIsVirtual(i)) { continue; }
                    cellSpIdx.Add(CellPolygon(i), i);
                }
            } else {
                for (int i = 0; i < Cells.Length; i++) {
                    cellSpIdx.Add(CellPolygon(i), i);
                }
            }
            return cellSpIdx;
        }

        /// <summary>
        /// Fixed at 4096 bins and with no readability check; each entry carries the cell index and
        /// its area as a float.
        /// </summary>
        public SpatialIndex<Tuple<int, float>> ComputeCellSpatialIndexWithAreas(bool skipVirtualCells) {
            var cellSpIdx = new SpatialIndex<Tuple<int, float>>(_extent, 4096);
            if (skipVirtualCells) {
                for (int i = 0; i < Cells.Length; i++) {
                    if (CellIsVirtual(i)) { continue; }
                    Polygon poly = CellPolygon(i);
                    cellSpIdx.Add(poly, new Tuple<int, float>(i, (float)poly.Area));
                }
            } else {
                for (int i = 0; i < Cells.Length; i++) {
                    Polygon poly = CellPolygon(i);
                    cellSpIdx.Add(poly, new Tuple<int, float>(i, (float)poly.Area));
                }
            }
            return cellSpIdx;
        }

        /// <summary>
        /// Computed once and cached under its own lock.
        /// </summary>
        public double[] GetAllCellAreas() {
            return LazyThreadsafe<double[]>.AllocateOnce(ref _cellAreas, _cellAreaLock, ComputeAllCellAreas);
        }

        /// <summary>
        /// Real cells only; each parallel range writes its own slots, so the threads don't overlap.
        /// </summary>
        private double[] ComputeAllCellAreas() {
            double[] areas = new double[NonVirtualCellCount];
            Parallel.SmartFor(NonVirtualCellCount, (start, finish) => {
                for (int i = start; i <= finish; i++) {
                    areas[i] = CellPolygon(i).Area;
                }
            });
            return areas;
        }

        /// <summary>
        /// Built once on first use and reused by NearestPerimeterFace.
        /// </summary>
        public SpatialIndex<int> GetFaceSpatialIndex() {
            return LazyThreadsafe<SpatialIndex<int>>.AllocateOnce(ref _faceSpatialIndex, _faceSpIdxLock, ComputeFaceSpatialIndex);
        }

        /// <summary>
        /// No faces or an invalid extent gives the default index. Faces missing an endpoint are
        /// skipped, and curved faces are added by their whole path, not just their end segment.
        /// </summary>
        public SpatialIndex<int> ComputeFaceSpatialIndex() {
            if (Faces.Count == 0 || !_extent.IsValid()) { return SpatialIndex<int>.DefaultSpatialIndex(); }
            var faceSpIdx = new SpatialIndex<int>(_extent, SpatialIndex.ReasonableBinCount(Faces.Count));
            for (int i = 0; i < Faces.Count; i++) {
                Face f = Faces[i];
                if (f.fpA == -1 || f.fpB == -1) { continue; }
                Point a = FacePoints[f.fpA].Point;
                Point b = FacePoints[f.fpB].Point;
                if (f.InternalPoints != null && f.InternalPoints.Count > 0) {
                    var pl = new Polyline(f.InternalPoints.Count + 2);
                    pl.Add(new Point(a));
                    pl.AddRange(f.InternalPoints);
                    pl.Add(new Point(b));
                    faceSpIdx.Add(pl, i);
                } else {
                    faceSpIdx.Add(new Segment(a, b), i);
                }
            }
            return faceSpIdx;
        }

        /// <summary>
        /// Uses one bin per face point and skips null face points; it is built fresh on each call.
        /// </summary>
        public SpatialIndex<int> ComputeFacepointSpatialIndex() {
            var fpSpIdx = new SpatialIndex<int>(_extent, FacePoints.Count);
            for (int i = 0; i <= FacePoints.Count - 1; i++) {
                FacePoint fp = FacePoints[i];
                if (fp.IsNull()) { continue; }
                fpSpIdx.Add(fp.Point, i);
            }
            return fpSpIdx;
        }

        /// <summary>
        /// Built once on first use and cached under its own lock.
        /// </summary>
        public double[,] GetFacePointCrossProductWeights() {
            return LazyThreadsafe<double[,]>.AllocateOnce(ref _benFpWeights, _benFpWeightsLock, ComputeBensFacepointWeights);
        }

        /// <summary>
        /// For face position k of a cell, the previous face (k-1, wrapping to the last) gives two
        /// points and face k gives the third; their cross product from Vector.CrossProduct fills
        /// the slot. Rows have 8 columns, the face limit named in GetMeshErrorMessage.
        /// </summary>
        private double[,] ComputeBensFacepointWeights() {
            const int maxFaces = 8;
            double[,] retn = new double[NonVirtualCellCount, maxFaces];
            Utility.Parallel.SmartFor(NonVirtualCellCount, (start, fin) => {
                for (int cellIdx = start; cellIdx <= fin; cellIdx++) {
                    Cell cell = Cells[cellIdx];
                    int cnt = cell.Faces.Count;
                    for (int fIdx = 0; fIdx < cnt; fIdx++) {
                        int f1 = fIdx;
                        int f2 = fIdx - 1;
                        if (f2 == -1) { f2 = cnt - 1; }
                        int fc1 = cell.Faces[f1];
                        int fc2 = cell.Faces[f2];
                        int tfp1 = Faces[fc2].GetFPPrev(cellIdx);
                        int tfp2 = Faces[fc2].GetFPNext(cellIdx);
                        int tfp3 = Faces[fc1].GetFPNext(cellIdx);
                        var p0 = FacePoints[tfp1].Point;
                        var pa = FacePoints[tfp2].Point;
                        var pb = FacePoints[tfp3].Point;
                        retn[cellIdx, fIdx] = Vector.CrossProduct(ref pa, ref pb, ref p0);
                    }
                }
            });
            return retn;
        }

        public BitArray GetSquareCells() {
            return LazyThreadsafe<BitArray>.AllocateOnce(ref _squareCells, _squareCellLock, ComputeSquareCells);
        }

        /// <summary>
        /// One flag per real cell; the four-slot buffer is passed to IsCellSquare for each cell.
        /// </summary>
        private BitArray ComputeSquareCells() {
            BitArray retn = new BitArray(NonVirtualCellCount);
            int[] fpidx = new int[4];
            for (int i = 0; i < retn.Length; i++) {
                retn[i] = IsCellSquare(i, fpidx);
            }
            return retn;
        }

        /// <summary>
        /// Builds a fresh face index on each call instead of the cached one, queries a box around
        /// the point, then keeps faces whose path is within the tolerance, the boundary included.
        /// </summary>
        public List<DiagnosticFace> FindFacesNear(Point pt, double distanceTolerance) {
            SpatialIndex<int> faceSpIdx = ComputeFaceSpatialIndex();
            Extent ext = Vectors.Extent.CenteredOn(pt, distanceTolerance * 2);
            List<int> faceIndexes = faceSpIdx.GetElements(ext, true);
            var retn = new List<DiagnosticFace>();
            foreach (int fIdx in faceIndexes) {
                Polyline f = FacePolyline(fIdx);
                if (f.DistanceToPoint(pt) <= distanceTolerance) {
                    retn.Add(new DiagnosticFace(this, Faces[fIdx], fIdx, f));
                }
            }
            return retn;
        }

        //Only checks if a 4-point cell is within 0.001 of square
        private bool IsCellSquare(int cidx, int[] buf4Elements) {
            // Only four-face cells can qualify.
            if (Cells[cidx].Faces.Count != 4) { return false; } //tri or n-gon
            List<int> fpidx = CellFacePoints(cidx);
            var pts = new List<FacePoint>();
            for (int i = 0; i < 4; i++) {
                pts.Add(FacePoints[fpidx[i]]);
            }
            // Corner coordinates are shifted by their minimum so the tests work on small values.
            double xMin, yMin;
                Utility.Buffers.MaxMin(new[] { pts[0].Point.X, pts[1].Point.X, pts[2].Point.X, pts[3].Point.X }, out _, out xMin);
                Utility.Buffers.MaxMin(new[] { pts[0].Point.Y, pts[1].Point.Y, pts[2].Point.Y, pts[3].Point.Y }, out _, out yMin);
                double x1, x2, x3, x4, y1, y2, y3, y4, xSum, ySum, xyAv, layoutOffset, rightLength;
                x1 = pts[0].Point.X - xMin;
                x2 = pts[1].Point.X - xMin;
                x3 = pts[2].Point.X - xMin;
                x4 = pts[3].Point.X - xMin;

                y1 = pts[0].Point.Y - yMin;
                y2 = pts[1].Point.Y - yMin;
                y3 = pts[2].Point.Y - yMin;
                y4 = pts[3].Point.Y - yMin;

                xSum = x1 + x2 + x3 + x4;
                ySum = y1 + y2 + y3 + y4;

                const double tol = 1E-3;
                // Each corner must sit the same distance from the mean in x and in y, within
                // 0.001, as the first corner's x distance. A unit square with corners (0,0),
                // (1,0), (1,1), (0,1) gives means 0.5 and all distances 0.5, so it passes. Rotated
                // squares and non-square rectangles fail.
                xyAv = xSum / 4.0;
                ySum = ySum / 4.0;
                layoutOffset = System.Math.Abs(x1 - xyAv);
                rightLength = System.Math.Abs(System.Math.Abs(x1 - xyAv) - layoutOffset);
                if (System.Math.Abs(System.Math.Abs(y1 - ySum) - layoutOffset) > tol || rightLength > tol) { return false; }

                rightLength = System.Math.Abs(System.Math.Abs(x2 - xyAv) - layoutOffset);
                if (System.Math.Abs(System.Math.Abs(y2 - ySum) - layoutOffset) > tol || rightLength > tol) { return false; }

                rightLength = System.Math.Abs(System.Math.Abs(x3 - xyAv) - layoutOffset);
                if (System.Math.Abs(System.Math.Abs(y3 - ySum) - layoutOffset) > tol || rightLength > tol) { return false; }
                rightLength = System.Math.Abs(System.Math.Abs(x4 - xyAv) - layoutOffset);
                if (System.Math.Abs(System.Math.Abs(y4 - ySum) - layoutOffset) > tol || rightLength > tol) { return false; }
                return true;
        }

        /// <summary>
        /// States that print a count read BadIndexes, which must be set for them; unlisted states
        /// give "Unknown Error".
        /// </summary>
        public string GetMeshErrorMessage() {
            switch (MeshCompletionState) {
                case MeshStatus.Complete: return "";
                case MeshStatus.PointsOutsidePerimeter: return BadIndexes.Count + " Error(s) - Points Outside of Perimeter";
                case MeshStatus.DuplicatePoints: return BadIndexes.Count + " Error(s) - Duplicate Cell Points";
                case MeshStatus.DisconnectedGraphs: return "Error - Disconnected Mesh Sections";
                case MeshStatus.FacePerimeterConnectionError: return BadIndexes.Count + " Error(s) - Face Perimeter Connection Error";
                case MeshStatus.MaxFacesPerCellExceeded: return BadIndexes.Count + " Error(s) - Maximum 8 Faces per Cell";
                case MeshStatus.FewerThanMinPerimeterPoints: return "Error - Needs More Perimeter Points";
                case MeshStatus.FewerThanMinNumCells: return "Error - Needs > 1 Cell";
                case MeshStatus.CellAreaTotalError: return "Cell Area Error";
                case MeshStatus.MinFaceLenError: return BadIndexes.Count + " Error(s) - Minimum Face Length Exceeded";
                case MeshStatus.PerimeterPolygonError: return StatusMessage;
            }
            return "Unknown Error";
        }

        /// <summary>
        /// Only MaxFacesPerCellExceeded is handled. For each real cell with more than 8 faces, up
        /// to its two longest straight faces each get a new cell point at their midpoint. A face
        /// already chosen for a neighbor is skipped without picking a third. The removal list
        /// always stays empty, and true is returned for this state even if nothing was suggested.
        /// </summary>
        public bool TryAutoFix(ref List<Point> suggestedNewCells, ref List<int> suggestedRemoveCells) {
            suggestedNewCells = new List<Point>();
            suggestedRemoveCells = new List<int>();
            if (MeshCompletionState == MeshStatus.MaxFacesPerCellExceeded) {
                HashSet<int> alreadyPicked = new HashSet<int>();
                for (int i = 0; i <= NonVirtualCellCount - 1; i++) {
                    Cell cell = Cells[i];
                    if (cell.Faces.Count > 8) {
                        List<int> faces = cell.Faces.Where(fidx => Faces[fidx].InternalPoints.IsNullOrEmpty())
                            .OrderByDescending(fidx => FaceSimpleLength(fidx)).ToList();
                        for (int j = 0; j <= System.Math.Min(2, faces.Count) - 1; j++) {
                            int fidx = faces[j];
                            if (alreadyPicked.Contains(fidx)) { continue; }
                            suggestedNewCells.Add(FaceSegment(fidx).Midpoint());
                            alreadyPicked.Add(fidx);
                        }
                    }
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// An incomplete mesh shows its error message; a complete one shows a fixed label.
        /// </summary>
        public override string ToString() {
            if (IsComplete == false) {
                return "Mesh: " + GetMeshErrorMessage();
            }
            return "Mesh 2DFV";
        }
    }
}
