using Geospatial.DataStructures;
using Geospatial.Vectors.MeshTopology;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Utility;
using UnitSystem = Utility.Units.UnitSystem;

namespace Geospatial.Vectors.Meshes;

/// <summary>
/// Part of the refactor from the FastUVA Program, which caches some computations and attributes of the mesh.<br />
/// <br />
/// It was also very common to compute things that were mathematically not appropriate for the
/// data in a meshUV file. I would like to standardize math methods into this class, so that
/// they're ready and rigorously used consistently. 
/// </summary>
public partial class HydraulicMeshComputer
{
    const double siGamma = 9810;
    const double uscGamma = 62.4;

    const double MinFaceAreaTolerance = 1e-20;          // Epsilon for face area to avoid division-by-zero in inverse area checks
    const double DeterminantInverseTolerance = 1e-10;   // Tolerance for matrix determinant to avoid singular matrix inversion
    
    /// <summary>
    /// _lock guards the lazily built caches; _perotLock is used only for PerotUV.
    /// </summary>
    private readonly System.Threading.Lock _lock = new();
    private readonly System.Threading.Lock _perotLock = new();
    

    /// <summary>Cell-based computations.</summary>
    public readonly CellCompute CellComputes;

    /// <summary>Node-based computations.</summary>
    public readonly NodeCompute NodeComputes;

    /// <summary>Face-based computations.</summary>
    public readonly FaceCompute FaceComputes;

    /// <summary>
    /// Each cache stays null until first read, is built once, and is then returned as the same
    /// instance. Writing into a returned array changes it for every caller.
    /// </summary>
    double[]? _faceInvLengths;
    double[]? _cellPgonAreas;
    double[]? _cellPgonAreaInv;
    double[]? _cellNodeAreas;
    float[]? _faceSimpleLengths;
    double[]? _faceRepDist;
    double[]? _faceRepDistSq;
    double[]? _faceRepDistInv;
    double[]? _faceInvPerpDistances;

    FaceAB[]? _faceAlphaCellBathAInv;
    FaceAB[]? _faceAlphaCellAInv;
    FaceAB[]? _faceAlpha;
    double[]? _cellAInv;

    int[]? _cellFaceStartIndex;
    Vector[]? _perotUV;
    Vector[]? _faceNormal;

    private readonly Mesh _mesh;
    private int? _maxFaceCount;
    private FaceTangential? _faceTangential;

    /// <summary>Gets the inverse lengths of faces.</summary>
    public double[] FaceInvLengths => _faceInvLengths ?? LazyThreadsafe<double[]>.AllocateOnce(ref _faceInvLengths, _lock, Mesh, static mesh => mesh.ComputeFaceInvertLengths());

    /// <summary>Gets the areas of the <see cref="Cell.Polygon"/>. See also: <see cref="CellAreas"/>.</summary>
    public double[] CellPolygonAreas => _cellPgonAreas ?? LazyThreadsafe<double[]>.AllocateOnce(ref _cellPgonAreas, _lock, Mesh, static mesh => mesh.ComputeCellPolygonAreas());

    /// <summary>Gets inverted area from <see cref="CellPolygonAreas"/></summary>
    public double[] CellPolygonAreaInv => _cellPgonAreaInv ?? LazyThreadsafe<double[]>.AllocateOnce(ref _cellPgonAreaInv, _lock, Mesh, static mesh => mesh.ComputeCellPolygonAreaInv());

    /// <summary>Gets the areas of the mesh cells.</summary>
    public double[] CellAreas => _cellNodeAreas ?? LazyThreadsafe<double[]>.AllocateOnce(ref _cellNodeAreas, _lock, Mesh, static mesh => mesh.ComputeCellSimpleAreas());
    
    /// <summary>Gets the simple lengths of faces.</summary>
    public float[] FaceSimpleLengths => _faceSimpleLengths ?? LazyThreadsafe<float[]>.AllocateOnce(ref _faceSimpleLengths, _lock, Mesh,
        mesh => { var result = new float[mesh.FaceCount]; for (int i = 0; i < mesh.FaceCount; i++) { result[i] = (float)mesh.FaceSimpleLength(i); } return result; });
    
    /// <summary>Gets the representative distances of the faces.</summary>
    /// <remarks>This is the distance between the cell center and either
    /// the mesh face midpoint for boundary faces, or the cell center on the
    /// other side of a shared edge.</remarks>
    public double[] FaceRepresentativeDistances
    {
        get
        {
            if (_faceRepDist is null)
            {
                EnsureAllFaceRepresentativeDistances();
            }
            return _faceRepDist;
        }
    }

    /// <summary>Gets the squared representative distances of the faces.</summary>
    /// <remarks>This is the distance between the cell center and either
    /// the mesh face midpoint for boundary faces, or the cell center on the
    /// other side of a shared edge.</remarks>
    public double[] FaceRepresentativeDistancesSquared
    {
        get
        {
            if (_faceRepDistSq is null)
            {
                EnsureAllFaceRepresentativeDistances();
            }
            return _faceRepDistSq;
        }
    }

    /// <summary>Gets the inverses of the <see cref="FaceRepresentativeDistances"/></summary>
    public double[] FaceRepresentativeInverseDistances
    {
        get
        {
            if (_faceRepDistInv is null)
            {
                EnsureAllFaceRepresentativeDistances();
            }
            return _faceRepDistInv;
        }
    }
    /// <summary>Gets the inverse of the face perpendicular distances.</summary>
    public double[] FaceInvPerpDistances => _faceInvPerpDistances ?? LazyThreadsafe<double[]>.AllocateOnce(ref _faceInvPerpDistances, _lock, Mesh, mesh =>
        {
            double[] fInvDists = new double[mesh.FaceCount];
            for (int f = 0; f < _mesh.FaceCount; f++)
            {
                Face face = _mesh.Faces[f];
                Point cellBPt;

                if (face.cellB == -1)
                {
                    // Boundary faces (cellB == -1) measure to the face midpoint instead of a
                    // second center.
                    cellBPt = _mesh.FaceMidPoint(f);
                }
                else
                {
                    cellBPt = _mesh.CellCenters[face.cellB];
                }

                // Signed: positive when cellB's center (or the midpoint on a boundary face) lies
                // on the side the stored normal points to. A zero distance stores an infinity,
                // since double division does not throw.
                double dist = (cellBPt - _mesh.CellCenters[face.cellA]).Dot(FaceNormal[f]);
                fInvDists[f] = 1 / dist;
            }
            return fInvDists;
        });
    
    /// <summary>Gets the face alpha weighted by the cell bath areas and their inverse.</summary>
    public FaceAB[] FaceAlphaCellBathAInv
    {
        get
        {
            if (_faceAlphaCellBathAInv is null)
            {
                EnsureAllFaceAlphas();
            }
            return _faceAlphaCellBathAInv;
        }
    }
    /// <summary>
    /// Gets the face alpha weighted by the cell areas and their inverse.
    /// </summary>
    /// <remarks>Can be used for momentum computations.</remarks>
    public FaceAB[] FaceAlphaCellAInv
    {
        get
        {
            if (_faceAlphaCellAInv is null)
            {
                EnsureAllFaceAlphas();
            }
            return _faceAlphaCellAInv;
        }
    }

    /// <summary>
    /// Inverse values of the cell areas used to produce <see cref="FaceAlphaCellAInv"/>.
    /// </summary>
    public double[] CellAInv
    {
        get
        {
            if (_cellAInv is null)
            {
                EnsureAllFaceAlphas();
            }
            return _cellAInv;
        }
    }

    /// <summary>
    /// Gets the face alpha weighted by no cell properties.
    /// </summary>
    /// <remarks>Can be used for kinetic energy computations.</remarks>
    public FaceAB[] FaceAlpha
    {
        get
        {
            if (_faceAlpha is null)
            {
                EnsureAllFaceAlphas();
            }
            return _faceAlpha;
        }
    }

    /// <summary>Gets the index on which the face data for each cell begins.</summary>
    /// <remarks>Used because Perot velocities are in a flat 1D array.</remarks>
    public int[] CellFaceStartIndex => _cellFaceStartIndex ?? LazyThreadsafe<int[]>.AllocateOnce<Mesh>(ref _cellFaceStartIndex, _lock, Mesh, static mesh =>
    {
        int[] retn = new int[mesh.CellCount];
        int count = 0;
        for (int i = 0; i < mesh.CellCount; i++)
        {
            // Prefix sum of face counts. Cells with 3, 4 and 3 faces start at 0, 3 and 7, and the
            // flat arrays hold 10 entries. A cell's entries run from its start for Faces.Length
            // items, in cell.Faces order.
            retn[i] = count;
            count += mesh.Cells[i].Faces.Count;
        }
        return retn;
    });
    /// <summary>
    /// Gets the face weights for Perot velocity computations.
    /// </summary>
    /// <remarks>Flat indexing.</remarks>
    public Vector[] PerotUV => _perotUV ?? LazyThreadsafe<Vector[]>.AllocateOnce<HydraulicMeshComputer>(ref _perotUV, _perotLock, this, hmc => hmc.ComputeCellFacePerotWeights());
    /// <summary>Gets all face normals.</summary>
    public Vector[] FaceNormal => _faceNormal ?? LazyThreadsafe<Vector[]>.AllocateOnce<Mesh>(ref _faceNormal, _lock, Mesh, static mesh => mesh.ComputeFaceNormals());


    /// <summary>Initializes a new <see cref="HydraulicMeshComputer"/>. </summary>
    /// <param name="mesh">The mesh to compute properties from.</param>
    public HydraulicMeshComputer(Mesh mesh)
    {
        _mesh = mesh;
        // The three compute structs each hold this instance, so every copy of them reads the same
        // lazily built caches.
        CellComputes = new CellCompute(this);
        FaceComputes = new FaceCompute(this);
        NodeComputes = new NodeCompute(this);
    }

    /// <summary>Sets the face tangential.</summary>
    /// <param name="fWeights">The f weights.</param>
    public void SetFaceTangential(double[] fWeights) => _faceTangential = new FaceTangential(_mesh, fWeights);

    private void EnsureAllFaceRepresentativeDistances()
    {
        // Double-checked: the second test under the lock makes concurrent first callers compute
        // the three arrays only once.
        if (_faceRepDist is null)
        {
            lock (_lock)
            {
                if (_faceRepDist is null)
                {
                    ComputeFaceRepresentativeDistances(out double[] faceDists, out double[] faceDistsSq, out double[] faceDistsInv);
                    _faceRepDistSq = faceDistsSq;
                    _faceRepDistInv = faceDistsInv;
                    // Assigned last because _faceRepDist is the field
                    // EnsureAllFaceRepresentativeDistances tests. If it became non-null first, a
                    // reader of the squared or inverse getter could pass that test and get back a
                    // companion array that is still null.
                    _faceRepDist = faceDists;
                }
            }
        }
    }

    private void EnsureAllFaceAlphas()
    {
        // Double-checked like the distances. The whole set of four arrays is produced by one call
        // and published together.
        if (_faceAlphaCellBathAInv is null)
        {
            lock (_lock)
            {
                if (_faceAlphaCellBathAInv is null)
                {
                    ComputeFaceAlphaParams(out FaceAB[] faceAlphaCellBathAInv, out FaceAB[] faceAlphaCellAInv, out FaceAB[] faceAlpha, out double[] cellAInv);

                    _faceAlphaCellAInv = faceAlphaCellAInv;
                    _faceAlpha = faceAlpha;
                    _cellAInv = cellAInv;
                    // Same ordering as the representative distances. _faceAlphaCellBathAInv is the
                    // field EnsureAllFaceAlphas tests, so it is assigned after the other three
                    // outputs.
                    _faceAlphaCellBathAInv = faceAlphaCellBathAInv;
                }
            }
        }
    }

    #region Calcs

    private void ComputeFaceRepresentativeDistances(out double[] faceDists, out double[] faceDistsSq, out double[] faceDistsInv)
    {
        faceDists = new double[_mesh.FaceCount];
        faceDistsSq = new double[_mesh.FaceCount];
        faceDistsInv = new double[_mesh.FaceCount];

        for (int f = 0; f < _mesh.FaceCount; f++)
        {
            Face face = _mesh.Faces[f];

            Point cellBPt;

            if (face.cellB == -1)
            {
                cellBPt = _mesh.FaceMidPoint(f);
            }
            else
            {
                cellBPt = _mesh.CellCenters[face.cellB];
            }

            // Straight-line distance, so unsigned, unlike FaceInvPerpDistances. Coincident points
            // give 0 and an infinite inverse.
            double dist = cellBPt.DistanceTo(_mesh.CellCenters[face.cellA]);

            faceDists[f] = dist;
            faceDistsSq[f] = dist * dist;
            faceDistsInv[f] = 1 / dist;

        }
    }

    private void ComputeFaceAlphaParams(out FaceAB[] faceAlphaCellBathAInv, out FaceAB[] faceAlphaCellAInv, out FaceAB[] faceAlpha, out double[] cellAInv)
    {
        faceAlphaCellBathAInv = new FaceAB[_mesh.FaceCount];
        faceAlphaCellAInv = new FaceAB[_mesh.FaceCount];
        faceAlpha = new FaceAB[_mesh.FaceCount];
        cellAInv = new double[_mesh.CellCount];

        //Lazy load both Geometric and simple cell areas.
        double[] cellPolyAreas = CellPolygonAreas;
        // Reading these getters also builds and caches both area arrays if they are not built yet.
        double[] cellSimpleAreas = CellAreas;

        for (int c = 0; c < _mesh.CellCount; c++)
        {
            // Inverses of the simple areas; a zero area gives +Infinity rather than an exception.
            cellAInv[c] = 1 / cellSimpleAreas[c];
        }

        for (int f = 0; f < _mesh.FaceCount; f++)
        {
            Face face = _mesh.Faces[f];

            double alphaA;

            // Boundary faces put the full weight on cellA and zero on the missing side.
            if (face.cellB == -1)
            {
                alphaA = 1;
                faceAlpha[f] = new FaceAB(alphaA, 0);
                faceAlphaCellBathAInv[f] = new FaceAB(alphaA / cellPolyAreas[face.cellA], 0);
                faceAlphaCellAInv[f] = new FaceAB(alphaA / cellSimpleAreas[face.cellA], 0);
                continue;
            }

            double alphaB;

            Point fpMP = _mesh.FaceMidPoint(f);
            // ND1 is the distance from cellA's center to the face midpoint along the normal, and
            // ND2 the distance from the midpoint on to cellB's center. Their sum is the
            // normal-projected center-to-center distance, despite the variable's name.
            double ND1 = FaceNormal[f].Dot(fpMP - _mesh.CellCenters[face.cellA]);
            double ND2 = FaceNormal[f].Dot(_mesh.CellCenters[face.cellB] - fpMP);
            double invTotDist = ND1 + ND2;

            // Each side's alpha is its own share of that distance, and the pair sums to 1. ND1 = 3
            // and ND2 = 1 give alphaA = 0.75 and alphaB = 0.25. A zero sum (both centers on the
            // face line) yields infinities or NaN, not an exception.
            alphaA = ND1 / invTotDist;
            alphaB = ND2 / invTotDist;

            faceAlphaCellBathAInv[f] = new FaceAB(alphaA / cellPolyAreas[face.cellA], alphaB / cellPolyAreas[face.cellB]);
            faceAlphaCellAInv[f] = new FaceAB(alphaA / cellSimpleAreas[face.cellA], alphaB / cellSimpleAreas[face.cellB]);
            faceAlpha[f] = new FaceAB(alphaA, alphaB);
        }

    }

    /// <summary>
    /// Built under _perotLock rather than _lock. Its factory reads CellAreas, FaceNormal and
    /// FaceSimpleLengths, which are themselves allocated under _lock.
    /// </summary>
    private Vector[] ComputeCellFacePerotWeights()
    {
        double[] cellAreas = CellAreas;
        Vector[] normals = FaceNormal;
        float[] faceSimpleLengths = FaceSimpleLengths;
        int totalFaceCount = GetTotalCellFaceCount();

        var uvWeights = new Vector[totalFaceCount];
        int index = 0;
        for (int c = 0; c < CellCount; c++)
        {
            Cell cell = Cells[c];
            Span<int> faceIdxs = cell.Faces.Span;
            double area = cellAreas[c];
            for (int i = 0; i < faceIdxs.Length; i++)
            {
                int fIdx = faceIdxs[i];
                Point fp = _mesh.FaceMidPoint(fIdx);
                Vector nVec = normals[fIdx];
                // Math.Abs keeps the distance positive whichever way the normal points; the
                // direction comes from nVec alone.
                double perpDist = Math.Abs(nVec.Dot(fp - _mesh.CellCenters[c]));
                float faceLength = faceSimpleLengths[fIdx];
                // Perot weight is the perpendicular distance from center to face midpoint, times
                // face length, over cell area. A square of side 2 (area 4) has distance 1 and
                // length 2 on each face, so each weight is 0.5. A reversed normal flips both this
                // weight vector and a normal velocity measured along it, so the product does not
                // depend on which way a normal points. Uniform flow (1, 0) then sums to (1, 0)
                // over the two x faces.
                double weight = perpDist * faceLength / area;
                uvWeights[index + i] = new Vector(weight * nVec.DeltaX, weight * nVec.DeltaY);
            }
            // Advanced by the cell's face count, so the layout matches CellFaceStartIndex exactly.
            index += faceIdxs.Length;
        }
        return uvWeights;
    }
    #endregion
    #region 2D Shape Metrics

    /// <summary>Gets the cell skewness.</summary>
    /// <value>The cell skewness.</value>
    public float[] CellSkewness => _cellSkewness ?? LazyThreadsafe<float[]>.AllocateOnce<Mesh>(ref _cellSkewness, _lock, Mesh, static mesh =>
        Enumerable.Range(0, mesh.CellCount).Select(i => MeshMetrics.CellSkewness(mesh, i)).ToArray());

    /// <summary>Gets the cell spacing.</summary>
    /// <value>The cell spacing.</value>
    public float[] CellSpacing => _cellSpacing ?? LazyThreadsafe<float[]>.AllocateOnce<Mesh>(ref _cellSpacing, _lock, Mesh, static mesh =>
        Enumerable.Range(0, mesh.CellCount).Select(i => 1 - MeshMetrics.CellCenterSpacing(mesh, i)).ToArray());

    /// <summary>Gets the cell circumcenter.</summary>
    /// <value>The cell circumcenter.</value>
    public float[] CellCircumcenter => _cellCircumcenter ?? LazyThreadsafe<float[]>.AllocateOnce<Mesh>(ref _cellCircumcenter, _lock, Mesh, static mesh =>
        Enumerable.Range(0, mesh.CellCount).Select(i => MeshMetrics.CellCircumcenter(mesh, i)).ToArray());

    /// <summary>Gets the cell area ratio.</summary>
    /// <value>The cell area ratio.</value>
    public float[] CellAreaRatio => _cellAreaRatio ?? LazyThreadsafe<float[]>.AllocateOnce<Mesh>(ref _cellAreaRatio, _lock, Mesh, static mesh =>
        Enumerable.Range(0, mesh.CellCount).Select(i => MeshMetrics.CellAreaRatio(mesh, i, true) - 1).ToArray());

    /// <summary>Gets the cell orthogonality.</summary>
    /// <value>The cell orthogonality.</value>
    public float[] CellOrthogonality => _cellOrthogonality ?? LazyThreadsafe<float[]>.AllocateOnce<Mesh>(ref _cellOrthogonality, _lock, Mesh, static mesh =>
        Enumerable.Range(0, mesh.CellCount).Select(i => MeshMetrics.CellOrthogonality(mesh, i)).ToArray());

    #endregion
    #region Lazy file unique computations

    private static void ComputeFaceVelocityXY(in double fVelNorm, in double fVelTang, in Vector fNorm, out double fVelX, out double fVelY)
    {
        // Rotates (normal, tangential) components into x and y, with the tangent taken as (-ny,
        // nx). Normal (1, 0) with vn = 2 and vt = 3 gives (2, 3); normal (0, 1) gives (-3, 2).
        fVelX = fVelNorm * fNorm.DeltaX - fVelTang * fNorm.DeltaY;
        fVelY = fVelNorm * fNorm.DeltaY + fVelTang * fNorm.DeltaX;
    }

    private Geospatial.DataStructures.SpatialIndex<int>? _cellSpIdx;
    private Geospatial.DataStructures.SpatialIndex<int>? _faceSpIdx;
    private Geospatial.DataStructures.SpatialIndex<int>? _facePtSpIdx;

    private float[]? _cellSkewness;
    private float[]? _cellSpacing;
    private float[]? _cellCircumcenter;
    private float[]? _cellAreaRatio;
    private float[]? _cellOrthogonality;

    /// <summary>
    /// Gets the <see cref="Mesh.ComputeCellSpatialIndex(bool)"/>, while lazy computing the cell spatial index if need be.
    /// </summary>
    public SpatialIndex<int> GetCellSpatialIndex() => _cellSpIdx ?? LazyThreadsafe<SpatialIndex<int>>.AllocateOnce<Mesh>(ref _cellSpIdx, _lock,
        Mesh, static mesh => mesh.ComputeCellSpatialIndex(true));

    /// <summary>
    /// Gets the <see cref="Mesh.ComputeFaceSpatialIndex"/>, while lazy computing the face spatial index if need be.
    /// </summary>
    public SpatialIndex<int> GetFaceSpatialIndex() => _faceSpIdx ?? LazyThreadsafe<SpatialIndex<int>>.AllocateOnce<Mesh>(ref _faceSpIdx, _lock,
        Mesh, static mesh => mesh.ComputeFaceSpatialIndex());

    /// <summary>
    /// Gets the <see cref="Mesh.ComputeFacepointSpatialIndex"/> while lazy computing the facepoint spatial index if need be.
    /// </summary>
    public SpatialIndex<int> GetFacePointSpatialIndex() => LazyThreadsafe<SpatialIndex<int>>.AllocateOnce<Mesh>(ref _facePtSpIdx, _lock,
        Mesh, static mesh => mesh.ComputeFacepointSpatialIndex());
    
    private double[]? _cellAreasSorted;
    
    /// <summary>
    /// Gets all <see cref="Cell.Polygon"/> areas in sorted array of increasing area.
    /// </summary>
    public double[] GetAllCellAreasSorted() => _cellAreasSorted ?? LazyThreadsafe<double[]>.AllocateOnce<HydraulicMeshComputer>(ref _cellAreasSorted, _lock, this, th => th.ComputeAllCellAreasSorted());

    private double[] ComputeAllCellAreasSorted()
    {
        // Cell polygon areas are expensive (compute not memoized).
        // Parallelize writes into a pre-sized buffer.
        double[] areas = new double[CellCount];
        Utility.Parallel.SmartFor(CellCount, (start, finish) =>
        {
            // finish is inclusive.
            for (int i = start; i <= finish; i++)
                areas[i] = Mesh.CellPolygon(i).Area;
        }, 4000);
        // Sorting drops the link to cell indices; only the distribution of areas remains.
        Array.Sort(areas);
        return areas;
    }
    #endregion
    #region Added 2026-01-17: precomputed facepoint cross-product weights per cell/neighbor

    private double[,]? _benFpWeights;

    /// <summary>
    /// Gets the node cross-product weights per cell/neighbor.
    /// </summary>
    public double[,] GetFacePointCrossProductWeights() => _benFpWeights ?? LazyThreadsafe<double[,]>.AllocateOnce<HydraulicMeshComputer>(ref _benFpWeights, _lock, this, th => th.ComputeBensFacepointWeights());
    /// <summary>
    /// Computes the node cross-product weights per cell/neighbor.
    /// </summary>
    private double[,] ComputeBensFacepointWeights()
    {
        // Rows are cells and columns are face slots. A cell with more than eight faces would write
        // past column 7 and throw IndexOutOfRangeException. Columns past a cell's face count stay
        // 0.
        double[,] retn = new double[CellCount, 8]; //Max 8 faces per cell.

        // Each cell writes only its own row - no synchronization needed.
        Utility.Parallel.SmartFor(CellCount, (start, fin) =>
        {
            for (int c = start; c <= fin; c++)
            {
                Cell cell = Cells[c];
                Span<int> cellFaceIdx = cell.Faces.Span;
                int safCount = cellFaceIdx.Length;
                for (int f = safCount, i = 0; i < f; i++)
                {
                    int i0 = i;
                    int iMinus = i - 1;
                    // Slot 0 pairs with the cell's last face, wrapping round.
                    if (iMinus == -1) { iMinus = f - 1; }

                    int fi0 = cellFaceIdx[i0];
                    int fiMinus = cellFaceIdx[iMinus];

                    int p0 = Faces[fiMinus].GetFPPrev(c);
                    int p1 = Faces[fiMinus].GetFPNext(c);
                    int pNext = Faces[fi0].GetFPNext(c);

                    Point pp0 = FacePoints[p0].Point;
                    Point pp1 = FacePoints[p1].Point;
                    Point ppn = FacePoints[pNext].Point;

                    // Uses two facepoints of the previous face and the next facepoint of the
                    // current face, all taken relative to cell c.
                    retn[c, i] = Vector.CrossProduct(pp1, ppn, pp0);
                }
            }
        }, 4000);
        return retn;
    }
    #endregion
    #region Helpers for per-cell-face indexing

	private int GetTotalCellFaceCount()
	{
		if (_mesh.CellCount == 0) { return 0; }

		// Start of the last cell plus its face count, e.g. 7 + 3 = 10 for counts 3, 4, 3. Zero
		// cells return 0 before CellCount - 1 would index -1.
		return CellFaceStartIndex[_mesh.CellCount - 1] +
		       _mesh.Cells[_mesh.CellCount - 1].Faces.Count;
	}
	#endregion
	/// <summary>Gets the mesh that is being computed on.</summary>
	public Mesh Mesh => _mesh;

	/// <summary>Gets the array of mesh faces.</summary>
	List<Face> Faces => Mesh.Faces;
    /// <summary>Gets the array of face points.</summary>
    List<FacePoint> FacePoints => Mesh.FacePoints;
    /// <summary>Gets the array of mesh cells.</summary>
    Cell[] Cells => Mesh.Cells;

    /// <summary> Gets the number of cells in the mesh.</summary>
    public int CellCount => Mesh.CellCount;
    /// <summary>Gets the number of faces in the mesh.</summary>
    public int FaceCount => Mesh.FaceCount;
    /// <summary>Gets the number of facepoints in the mesh.</summary>
    public int FacePointCount => Mesh.NodeCount;
    /// <summary>Gets the nodecount the mesh.</summary>
    public int NodeCount => Mesh.NodeCount;

    /// <summary>Gets the maximum number of faces in any mesh cell.</summary>
    public int MaxFaceCount => _maxFaceCount ?? LazyThreadsafe<int?>.AllocateOnce<Mesh>(ref _maxFaceCount, _lock, Mesh, static mesh =>
    {
        int count = 0;
        // Zero cells give 0.
        for (int i = 0; i < mesh.CellCount; i++) { count = Math.Max(count, mesh.Cells[i].Faces.Count); }
        return count;
    }).Value;

    /// <summary>Gets the <see cref="FaceTangential"/> computer.</summary>
    public FaceTangential FaceTangential => _faceTangential ?? LazyThreadsafe<FaceTangential>.AllocateOnce<Mesh>(ref _faceTangential, _lock,
        Mesh, static mesh => new FaceTangential(mesh, null));
    #region Cell Run Methods

    /// <summary>Cell-based computations on the mesh.</summary>
    public partial struct CellCompute(HydraulicMeshComputer hmc)
    {
        private readonly HydraulicMeshComputer _hmc = hmc;
        #region Scalar on Cells

        /// <summary>Computes cell scalar values from face values using a planar regression over adjacent faces.</summary>
        /// <param name="cIdx">The cell index.</param>
        /// <param name="faceValues">Face scalar values ordered by face index.</param>
        /// <param name="GetFaceApplicationPoint">The GetFaceApplicationPoint.</param>
        /// <returns>Interpolated scalar value for the specified cell.</returns>
        public float Scalar_FromFaces_PlanarZ(int cIdx, Span<FaceValues> faceValues, Func<int, Point> GetFaceApplicationPoint)
        {
            Cell cell = _hmc.Cells[cIdx];
            Span<int> fIdx = cell.Faces.Span;

            PlanarRegression cellFitPlane = new(_hmc.Mesh.CellCenters[cIdx]);
            foreach (int i in fIdx)
            {
                var face = _hmc.Faces[i];
                float faceValue;
                // Takes the face's value on this cell's side: ValueA when the cell is cellA,
                // otherwise ValueB.
                if (cIdx == face.cellA) { faceValue = faceValues[i].ValueA; }
                else { faceValue = faceValues[i].ValueB; }
                if (faceValue != (float)FaceValues.InvalidValue)
                {
                    cellFitPlane.Add(GetFaceApplicationPoint(i), faceValue);
                }
            }
            // With no valid face values the cell gets InvalidValue instead of a fit.
            if (cellFitPlane.Count == 0) { return (float)FaceValues.InvalidValue; }
            return (float)cellFitPlane.SolveZ();
        }

        /// <summary>
        /// Computes a cell value from node values using a planar regression about the center
        /// of the cell.
        /// </summary>
        /// <param name="cIdx">The c index.</param>
        /// <param name="nodeValues">The node values.</param>
        public float Scalar_FromNodes_PlanarZ(int cIdx, Span<float> nodeValues)
        {
            Cell cell = _hmc.Cells[cIdx];
            PlanarRegression cellFitPlane = new(_hmc.Mesh.CellCenters[cIdx]);

            Span<int> cellFIdxs = cell.Faces.Span;

            for (int i = 0; i < cellFIdxs.Length; i++)
            {
                int fIdx = cellFIdxs[i];
                Face f = _hmc.Faces[fIdx];
                int fpIdx = f.GetFPNext(cIdx);
                float nVal = nodeValues[fpIdx];
                if (nVal != (float)FaceValues.InvalidValue)
                {
                    FacePoint fp = _hmc.FacePoints[fpIdx];
                    cellFitPlane.Add(fp.Point, nVal);
                }
            }

            if (cellFitPlane.Count == 0) { return (float)FaceValues.InvalidValue; }
            return (float)cellFitPlane.SolveZ();
        }

        /// <summary>Computes cell scalar values from face values.</summary>
        public float[] Scalar_FromFaces(Span<float> faceScalarValues, SpatialAveragingMode mode)
        {
            float[] retn = new float[_hmc.Mesh.CellCount];
            Scalar_FromFaces(faceScalarValues, mode, retn);
            return retn;
        }
        /// <summary>Computes cell scalar values from face values.</summary>
        /// <exception cref="ArgumentException"></exception>
        /// <exception cref="NotImplementedException"></exception>
        /// <exception cref="NotSupportedException"></exception>
        public void Scalar_FromFaces(Span<float> faceScalarValues, SpatialAveragingMode mode, Span<float> outCellVals)
        {
            // outCellVals must hold exactly one entry per cell.
            if (outCellVals.Length != _hmc.Mesh.CellCount)
            {
                throw new ArgumentException("outCellVals wrong size.");
            }
            if (mode == SpatialAveragingMode.SimpleAverage)
            {
                Scalar_FromFaces_SimpleAverage<float>(faceScalarValues, outCellVals);
            }
            else if (mode == SpatialAveragingMode.PlanarRegression)
            {
                throw new NotImplementedException();
            }
            else
            {
                throw new NotSupportedException();
            }
        }

        /// <summary>Cells the vals from faces.</summary>
        /// <param name="faceScalarValues">The face scalar values.</param>
        /// <returns>Cell values averaged from adjacent faces.</returns>
        public T[] Scalar_FromFaces_SimpleAverage<T>(Span<T> faceScalarValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            T[] retn = new T[_hmc.Mesh.CellCount];
            Scalar_FromFaces_SimpleAverage(faceScalarValues, retn);
            return retn;
        }

        /// <summary>Cels the vals from faces.</summary>
        /// <param name="faceScalarValues">The face scalar values.</param>
        /// <param name="outCellVals">Cell values averaged from adjacent faces.</param>
        public void Scalar_FromFaces_SimpleAverage<T>(Span<T> faceScalarValues, Span<T> outCellVals) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            for (int i = 0; i < _hmc.Mesh.CellCount; i++)
            {
                outCellVals[i] = Scalar_FromFaces_SimpleAverage(i, faceScalarValues);
            }
        }

        /// <summary>Computes a cell scalar value from face values using a planar regression over adjacent faces.</summary>
        /// <param name="cIdx">The cell index.</param>
        /// <param name="faceValues">Face scalar values ordered by face index.</param>
        /// <param name="getFaceApplicationPoint">The get face application point.</param>
        /// <returns>Interpolated scalar value for the specified cell.</returns>
        public float Scalar_FromFaces_PlanarZ(int cIdx, Span<float> faceValues, Func<int, Point> getFaceApplicationPoint)
        {
            Cell cell = _hmc.Cells[cIdx];
            Span<int> fIdx = cell.Faces.Span;

            PlanarRegression cellFitPlane = new(_hmc.Mesh.CellCenters[cIdx]);
            foreach (int i in fIdx)
            {
                float faceValue = faceValues[i];
                if (faceValue != (float)FaceValues.InvalidValue)
                {
                    cellFitPlane.Add(getFaceApplicationPoint(i), faceValue);
                }
            }
            if (cellFitPlane.Count == 0) { return (float)FaceValues.InvalidValue; }
            return (float)cellFitPlane.SolveZ();
        }

        /// <summary>
        /// Gets the maximum absolute face value for a cell. Able to store NAN values in vector values.
        /// </summary>
        /// <returns>Cell value selected using absolute-maximum logic across its faces.</returns>
        public T[] Scalar_FromFaces_AbsMaximum<T>(Span<T> faceScalarValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            T[] retn = new T[_hmc.Mesh.CellCount];
            Scalar_FromFaces_AbsMaximum(faceScalarValues, retn);
            return retn;
        }

        /// <summary>
        /// Gets the maximum absolute face value for a cell.
        /// </summary>
        public void Scalar_FromFaces_AbsMaximum<T>(Span<T> faceScalarValues, Span<T> outCellValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            for (int i = 0; i < _hmc.Mesh.CellCount; i++)
            {
                outCellValues[i] = Scalar_FromFaces_AbsMaximum(i, faceScalarValues);
            }
        }

        /// <summary>
        /// Computes the cell velocity from local face-perpendicular velocity magnitudes, given in the
        /// order of the cell's faces.
        /// </summary>
        /// <returns>
        /// Cell velocity computed from normal-velocity reconstruction using least squares.
        /// </returns>
        public Vector Vector_FromFaces_PerpLeastSquares_Local(int cIdx, Span<float> localFacePerpendicularVectorMagnitude)
        {
            Vector[] faceNormals = _hmc.FaceNormal;
            FaceVelocityCoef coefMatrix = _hmc.CellComputes.VelocityCoef(cIdx);

            Cell cell = _hmc.Mesh.Cells[cIdx];

            double weightedNormalX = 0;
            double weightedNormalY = 0;

            Span<int> faceIdxs = cell.Faces.Span;
            for (int fLocIdx = 0; fLocIdx < faceIdxs.Length; fLocIdx++)
            {
                int gIdx = faceIdxs[fLocIdx];

                Vector nVec = faceNormals[gIdx];
                // Indexed by position in cell.Faces. The global overload indexes by face index
                // instead.
                float vPerp = localFacePerpendicularVectorMagnitude[fLocIdx];

                weightedNormalX += nVec.X * vPerp;
                weightedNormalY += nVec.Y * vPerp;
            }

            return coefMatrix.Compute(weightedNormalX, weightedNormalY);
        }

        /// <summary>
        /// Computes the cell velocity from global face-perpendicular velocity magnitudes, indexed
        /// by global face index.
        /// </summary>
        /// <returns>
        /// Cell velocity computed from global normal-velocity reconstruction using least squares.
        /// </returns>
        public Vector Vector_FromFaces_PerpLeastSquares_Global(int cIdx, Span<float> globalFacePerpendicularVectorMagnitude)
        {
            Vector[] faceNormals = _hmc.FaceNormal;
            FaceVelocityCoef coefMatrix = VelocityCoef(cIdx);

            Cell cell = _hmc.Mesh.Cells[cIdx];

            double weightedNormalX = 0;
            double weightedNormalY = 0;

            Span<int> faceIdxs = cell.Faces.Span;
            for (int i = 0; i < faceIdxs.Length; i++)
            {
                int faceIdx = faceIdxs[i];
                Vector nVec = faceNormals[faceIdx];
                float perpFaceVelocity = globalFacePerpendicularVectorMagnitude[faceIdx];
                weightedNormalX += nVec.X * perpFaceVelocity;
                weightedNormalY += nVec.Y * perpFaceVelocity;
            }

            return coefMatrix.Compute(weightedNormalX, weightedNormalY);
        }

        /// <summary>Averages face vectors onto every cell.</summary>
        public Vector[] Vector_FromFaces_SimpleAverage(Span<Vector> faceVectors)
        {
            Vector[] retn = new Vector[_hmc.Mesh.CellCount];
            Vector_FromFaces_SimpleAverage(faceVectors, retn);
            return retn;
        }
        /// <summary>Averages face vectors onto every cell.</summary>
        public void Vector_FromFaces_SimpleAverage(Span<Vector> faceVectors, Span<Vector> outCellVals)
        {
            for (int i = 0; i < _hmc.Mesh.CellCount; i++)
            {
                outCellVals[i] = Vector_FromFaces_SimpleAverage(i, faceVectors);
            }
        }
        /// <summary>
        /// Provides the vector value of a single cell, averaging the vectors of all its faces.
        /// </summary>
        public Vector Vector_FromFaces_SimpleAverage(int cIdx, Span<Vector> faceVectors)
        {
            Cell cell = _hmc.Mesh.Cells[cIdx];

            Span<int> faceIdxs = cell.Faces.Span;
            int faceCount = faceIdxs.Length;

            Vector retn = Vector.Zero;

            for (int i = 0; i < faceCount; i++)
            {
                int faceIdx = faceIdxs[i];
                Vector faceVec = faceVectors[faceIdx];
                retn += faceVec;
            }

            return retn / faceCount;
        }

        /// <summary>
        /// Synthesizes the computational stencil from the values of the faces around the cell. This should not be used 
        /// often because of extreme overhead.
        /// </summary>
        /// <returns><see cref="FaceVelocityCoef"/> representing orthogonal 2x2 matrix-like average normal velocity per cell.</returns>
        public FaceVelocityCoef VelocityCoef(int cIdx)
        {
            FaceVelocityCoef retn;
            retn = default;

            Cell cell = _hmc.Mesh.Cells[cIdx];

            Span<int> faceIdxs = cell.Faces.Span;
            Vector[] faceNormals = _hmc.FaceNormal;
            for (int i = 0; i < faceIdxs.Length; i++)
            {
                int fIdx = faceIdxs[i];
                Vector nVec = faceNormals[fIdx];
                retn.AddFaceNormal(nVec);
            }
            retn.Complete();
            return retn;
        }
        /// <summary>
        /// Computes the velocities for a single cell by averaging over the <see cref="Cell.Faces"/> in a computational way.
        /// </summary>
        /// <param name="cIdx">The c index.</param>
        /// <param name="faceVelocities">The face velocities.</param>
        /// <remarks>Velocities reflect the full hydrologic state. A non-zero velocity time-series does not specify
        /// what fluid is actually moving.</remarks>
        public Vector[] VelocityTimeSeries(int cIdx, Dictionary<int, float[]> faceVelocities)
        {
            // The timestep count comes from the first dictionary entry. ElementAt(0) throws on an
            // empty dictionary, and every face of the cell needs an entry at least that long.
            int timesteps = faceVelocities.ElementAt(0).Value.Length;
            Vector[] retn = new Vector[timesteps];

            FaceVelocityCoef coefMatrix = VelocityCoef(cIdx);
            Cell cell = _hmc.Mesh.Cells[cIdx];
            Span<int> faceIdxs = cell.Faces.Span;

            for (int time = 0; time < timesteps; time++)
            {
                double weightedNormalX = 0;
                double weightedNormalY = 0;
                // Values from cell.Faces are global face indices and key both FaceNormal and the
                // dictionary.
                foreach (int localFIdx in faceIdxs)
                {
                    var faceNormal = _hmc.FaceNormal[localFIdx];
                    var velocity = faceVelocities[localFIdx][time];

                    weightedNormalX += faceNormal.X * velocity;
                    weightedNormalY += faceNormal.Y * velocity;
                }

                double valX = coefMatrix.A22 * weightedNormalX - coefMatrix.A12 * weightedNormalY;
                double valY = -coefMatrix.A12 * weightedNormalX + coefMatrix.A11 * weightedNormalY;

                retn[time] = new(valX, valY);
            }

            return retn;
        }
        /// <summary>Computes Perot cell velocities for the cells in <paramref name="cellIndexes"/> from <paramref name="start"/> to <paramref name="stop"/>.</summary>
        public void PerotVelocity(Span<double> faceVel, Span<Vector> cellVel, List<int> cellIndexes, int start, int stop)
        {
            // start and stop are both inclusive: start 2 and stop 5 cover four list entries.
            // cellVel is indexed by cell index, so it must span every cell.
            PerotVelocity(CollectionsMarshal.AsSpan(cellIndexes).Slice(start, stop + 1 - start), faceVel, cellVel);
        }
        /// <summary>Computes Perot cell velocities for the given cells.</summary>
        public void PerotVelocity(Span<int> cells, Span<double> faceVel, Span<Vector> cellVel)
        {
            Span<Vector> allPerot = _hmc.PerotUV;

            Mesh mesh = _hmc.Mesh;
            int[] allFaceStart = _hmc.CellFaceStartIndex;

            for (int i = 0; i < cells.Length; i++)
            {
                int cIdx = cells[i];
                Span<int> faceIdxs = mesh.Cells[cIdx].Faces.Span;
                int cellFaceCount = faceIdxs.Length;
                int fStart = allFaceStart[cIdx];

                // Each cell reads only its own slice of PerotUV, located through
                // CellFaceStartIndex.
                cellVel[cIdx] = PerotVelocity(cIdx, faceVel, allPerot.Slice(fStart, cellFaceCount));
            }
        }
        /// <summary>Computes Perot cell velocities for all cells.</summary>
        public void PerotVelocity(Span<double> faceVel, Span<Vector> cellVel)
        {
            Span<Vector> allPerot = _hmc.PerotUV;

            Mesh mesh = _hmc.Mesh;
            int fStart = 0;

            for (int cIdx = 0; cIdx < mesh.CellCount; cIdx++)
            {
                Span<int> faceIdxs = mesh.Cells[cIdx].Faces.Span;
                int cellFaceCount = faceIdxs.Length;

                cellVel[cIdx] = PerotVelocity(cIdx, faceVel, allPerot.Slice(fStart, cellFaceCount));

                // The running offset reproduces CellFaceStartIndex without reading it.
                fStart += cellFaceCount;
            }
        }

        /// <summary>
        /// Sum of weight vector times normal face velocity. The slice is in cell.Faces order, the
        /// order PerotUV was built in, so position i in both lines up.
        /// </summary>
        private Vector PerotVelocity(int cIdx, Span<double> globalFaceNormalVelocities, Span<Vector> localPerotUVFaces)
        {
            Mesh mesh = _hmc.Mesh;
            Span<int> faceIdxs = mesh.Cells[cIdx].Faces.Span;
            int cellFaceCount = faceIdxs.Length;
            double valU = 0;
            double valV = 0;
            for (int i = 0; i < cellFaceCount; i++)
            {
                Vector perotWeights = localPerotUVFaces[i];
                int gFIdx = faceIdxs[i];
                double normalFaceVel = globalFaceNormalVelocities[gFIdx];
                valU += perotWeights.X * normalFaceVel;
                valV += perotWeights.Y * normalFaceVel;
            }
            return new Vector(valU, valV);
        }

        /// <summary>Computes weighted least-squares cell velocities for all cells.</summary>
        public void VelocityWLS(Span<double> faceArea, Span<double> faceVel, Span<Vector> cellVel)
        {
            for (int cIdx = 0; cIdx < _hmc.CellCount; cIdx++)
            {
                cellVel[cIdx] = VelocityWLS(cIdx, faceArea, faceVel);
            }
        }
        /// <summary>Computes weighted least-squares cell velocities for the cells in <paramref name="cellList"/> from <paramref name="start"/> to <paramref name="stop"/>.</summary>
        public void VelocityWLS(Span<double> faceArea, Span<double> faceVel, Span<Vector> cellVel, List<int> cellList, int start, int stop)
        {
            VelocityWLS(CollectionsMarshal.AsSpan(cellList).Slice(start, stop + 1 - start), faceArea, faceVel, cellVel);
        }
        /// <summary>Computes weighted least-squares cell velocities for the given cells.</summary>
        public void VelocityWLS(Span<int> cellIndexes, Span<double> faceArea, Span<double> faceVel, Span<Vector> cellVel)
        {
            Span<int> cells = cellIndexes;
            for (int i = 0; i < cells.Length; i++)
            {
                int cIdx = cells[i];
                cellVel[cIdx] = VelocityWLS(cIdx, faceArea, faceVel);
            }
        }

        /// <summary>Computes the weighted least-squares velocity of a single cell.</summary>
        public Vector VelocityWLS(int cIdx, Span<double> faceArea, Span<double> faceVel)
        {
            double sumAWeight, sumXWeight, sumYWeight, nnSum, nvSum;

            double metricCellAInv = _hmc.CellAInv[cIdx];

            double csn1sq = 0, csn1n2 = 0, csn2sq = 0, csv = 0, csn2v = 0;

            Cell cell = _hmc.Mesh.Cells[cIdx];
            Span<int> faceIdxs = cell.Faces.Span;
            Vector[] faceNormals = _hmc.FaceNormal;
            foreach (int fIdx in faceIdxs)
            {
                // Faces with area below MinFaceAreaTolerance are left out of the fit entirely.
                if (faceArea[fIdx] < MinFaceAreaTolerance) { continue; }
                Vector nv = faceNormals[fIdx];
                double valV = faceVel[fIdx];

                nnSum = nv.DeltaX;
                nvSum = nv.DeltaY;

                // The weight is face area times the cell's inverse simple area. A factor shared by
                // every face cancels between the numerators and det below; it only shifts where
                // the determinant floor applies.
                sumAWeight = faceArea[fIdx] * metricCellAInv;
                sumXWeight = sumAWeight * nnSum;
                sumYWeight = sumAWeight * nvSum;

                // Sums for the normal equations of min Σ w (n·u - v)²: the matrix [Σw nx², Σw nx
                // ny; Σw nx ny, Σw ny²] times u equals [Σw nx v, Σw ny v].
                csn1sq += sumXWeight * nnSum;
                csn1n2 += sumXWeight * nvSum;
                csn2sq += sumYWeight * nvSum;

                csv += sumXWeight * valV;
                csn2v += sumYWeight * valV;

            }
            double det = csn1sq * csn2sq - csn1n2 * csn1n2;
            // For positive weights det is never negative. Values under
            // DeterminantInverseTolerance, including 0 when every face was skipped, are raised to
            // it, so the result stays finite and is (0, 0) when nothing contributed.
            double den2 = 1.0D / Math.Max(det, DeterminantInverseTolerance);

            // Cramer's rule. On a square cell with normals (±1, 0) and (0, ±1) and weight w each,
            // csn1sq = csn2sq = 2w and csn1n2 = 0. Uniform flow (1, 0) gives v = ±1 on the x
            // faces, so csv = 2w and valX = 1.
            double valX = (csn2sq * csv - csn1n2 * csn2v) * den2;
            double valY = (csn1sq * csn2v - csn1n2 * csv) * den2;
            return new Vector(valX, valY);

        }
        #endregion
        #region Gradient, D-Velocity, and Shear Stres
        /// <summary>Computes cell gradients from interleaved face A/B values.</summary>
        /// <exception cref="ArgumentException"></exception>
        public void GradientXY(Span<double> faceValuesAB, Span<double> cellVol, Span<Vector> outCellGradient)
        {
            // faceValuesAB holds the A and B values of each face side by side, so its length is
            // twice FaceCount.
            if (faceValuesAB.Length != (_hmc.Mesh.FaceCount * 2))
            {
                throw new ArgumentException("faceValuesAB wrong size.");
            }
            // The cast reinterprets each interleaved (A, B) pair as one FaceAB, so FaceAB must be
            // laid out as two doubles in that order.
            Span<FaceAB> faceValsLR = MemoryMarshal.Cast<double, FaceAB>(faceValuesAB);

            GradientXY(faceValsLR, cellVol, outCellGradient);
        }
        /// <summary>Computes cell gradients from face A/B values.</summary>
        public void GradientXY(Span<FaceAB> faceValsLR, Span<double> cellVol, Span<Vector> outCellGradient)
        {
            for (int i = 0; i < _hmc.Mesh.CellCount; i++)
            {
                // Half-kernel fills use cellVol==0 as the instruction to zero outputs.
                if (cellVol[i] == 0d) { outCellGradient[i] = Vector.Zero; continue; }
                // Compute cell gradient from adjacent face AB samples.
                outCellGradient[i] = GradientXY(i, faceValsLR);
            }
        }
        /// <summary>Computes the gradient of a single cell from face A/B values.</summary>
        public Vector GradientXY(int cIdx, Span<FaceAB> faceValsLR)
        {
            Cell cell = _hmc.Mesh.Cells[cIdx];
            Span<int> faceIdxs = cell.Faces.Span;
            // Cells with fewer than three faces get a zero gradient.
            if (faceIdxs.Length < 3)
            {
                return Vector.Zero;
            }

            double xL = 0, xR = 0;
            for (int f = 0; f < faceIdxs.Length; f++)
            {
                int gIdx = faceIdxs[f];
                Segment fVec = _hmc.Mesh.FaceSegment(gIdx);

                Face face = _hmc.Mesh.Faces[gIdx];
                bool onA = face.cellA == cIdx;
                int alphaPIdx = onA ? 0 : 1;
                // (1 - 2 * alphaPIdx) is +1 on cellA's side and -1 on cellB's, so the two cells
                // traverse their shared face in opposite directions.
                double dty = (1 - 2 * alphaPIdx) * fVec.DeltaY;
                double dtx = (1 - 2 * alphaPIdx) * fVec.DeltaX;

                FaceAB faceVal = faceValsLR[gIdx];
                double faceVal_p = onA ? faceVal.ValueA : faceVal.ValueB;

                // Green-Gauss sum. For a segment running counterclockwise around the cell, (Δy,
                // -Δx) is the outward normal times the length. xL collects the x-derivative and xR
                // the y-derivative; dividing by the cell area below gives the mean gradient.
                xL += faceVal_p * dty;
                xR -= faceVal_p * dtx;
            }

            // Uses the simple cell areas through CellAInv, not the polygon areas.
            double metricCellAInv = _hmc.CellAInv[cIdx];
            xL *= metricCellAInv;
            xR *= metricCellAInv;

            return new Vector(xL, xR);
        }
        /// <summary>Computes U/V velocity gradients for all cells.</summary>
        /// <exception cref="ArgumentException"></exception>
        public void GradientUVXY(Span<FaceUVAB> faceUVLR, Span<double> cellVol, Span<GradientUVXY> outCellGradUVXY)
        {
            if (outCellGradUVXY.Length != _hmc.Mesh.CellCount)
            {
                throw new ArgumentException("outCellGradUVXY wrong size.");
            }
            for (int c = 0; c < _hmc.Mesh.CellCount; c++)
            {
                if (cellVol[c] == 0d) { outCellGradUVXY[c] = Geospatial.Vectors.GradientUVXY.Zero; continue; }
                outCellGradUVXY[c] = GradientUVXY(c, faceUVLR);
            }
        }
        /// <summary>Computes U/V velocity gradients for the given cells.</summary>
        public void GradientUVXY(List<int> cellIndices, Span<FaceUVAB> faceUVLR, Span<double> cellVol, Span<GradientUVXY> outCellGradUVXY)
        {
            GradientUVXY(CollectionsMarshal.AsSpan(cellIndices), faceUVLR, cellVol, outCellGradUVXY);
        }
        /// <summary>Computes U/V velocity gradients for the given cells.</summary>
        /// <exception cref="ArgumentException"></exception>
        public void GradientUVXY(Span<int> cellIndices, Span<FaceUVAB> faceUVAB, Span<double> cellVol, Span<GradientUVXY> outCellGradUVXY)
        {
            if (outCellGradUVXY.Length != cellIndices.Length)
            {
                throw new ArgumentException("outCellGradUVXY wrong size.");
            }
            for (int i = 0; i < cellIndices.Length; i++)
            {
                int c = cellIndices[i];
                if (cellVol[c] == 0d) { outCellGradUVXY[c] = Geospatial.Vectors.GradientUVXY.Zero; continue; }
                outCellGradUVXY[c] = GradientUVXY(c, faceUVAB);
            }
        }
        /// <summary>Computes the U/V velocity gradients of a single cell.</summary>
        public GradientUVXY GradientUVXY(int cIdx, Span<FaceUVAB> faceUVLR)
        {
            Mesh mesh = _hmc.Mesh;
            double[] allMetric = _hmc.CellAInv;
            Cell cell = mesh.Cells[cIdx];
            Span<int> faceIdxs = cell.Faces.Span;
            if (faceIdxs.Length < 3)
            {
                return Geospatial.Vectors.GradientUVXY.Zero;
            }
            double uL = 0, uR = 0, vL = 0, vR = 0;
            for (int f = 0; f < faceIdxs.Length; f++)
            {
                int gIdx = faceIdxs[f];

                Segment fVec = mesh.FaceSegment(gIdx);

                Face face = mesh.Faces[gIdx];
                bool onA = face.cellA == cIdx;
                int alphaPIdx = onA ? 0 : 1;
                double dty = (1 - 2 * alphaPIdx) * fVec.DeltaY;
                double dtx = (1 - 2 * alphaPIdx) * fVec.DeltaX;

                FaceUVAB faceVal = faceUVLR[gIdx];
                double faceVal_p_u, faceVal_p_v;
                if (onA)
                {
                    faceVal_p_u = faceVal.UA;
                    faceVal_p_v = faceVal.VA;
                }
                else
                {
                    faceVal_p_u = faceVal.UB;
                    faceVal_p_v = faceVal.VB;
                }
                uL += faceVal_p_u * dty;
                uR -= faceVal_p_u * dtx;
                vL += faceVal_p_v * dty;
                vR -= faceVal_p_v * dtx;
            }

            double metric = allMetric[cIdx];
            uL *= metric; uR *= metric;
            vL *= metric; vR *= metric;

            return new GradientUVXY(uL, uR, vL, vR);
        }

        /// <summary>Computes cell velocity strain rates from full face-normal and face-tangential velocities.</summary>
        /// <param name="faceVelNorm">Face-normal velocity magnitudes.</param>
        /// <param name="faceVelTang">Face-tangential velocity magnitudes for both sides of each face.</param>
        /// <param name="cellVol">Cell-average wetted/flow thickness from FlowDepth or Eulerian depth.</param>
        /// <param name="outCellStrainRates">Output cell-center strain-rate magnitudes.</param>
        public void StrainRate(Span<double> faceVelNorm, double[,] faceVelTang, Span<double> cellVol, Span<double> outCellStrainRates)
        {
            for (int c = 0; c < _hmc.Mesh.CellCount; c++)
            {
                // Cell strain follows cell gradient velocity setting.
                if (cellVol[c] == 0d) { outCellStrainRates[c] = 0; continue; }
                outCellStrainRates[c] = StrainRate(c, faceVelNorm, faceVelTang);
            }
        }
        /// <summary>
        /// Computes cell velocity strain rates from full face-normal and face-tangential velocities for a restricted cell list.
        /// </summary>
        /// <param name="cellIndices">Cell indices to compute.</param>
        /// <param name="faceVelNorm">Face-normal velocity magnitudes.</param>
        /// <param name="faceVelTang">Face-tangential velocity magnitudes for both sides of each face.</param>
        /// <param name="cellVol">Cell-average wetted/flow thickness from FlowDepth or Eulerian depth.</param>
        /// <param name="outCellStrainRates">Output cell-center strain-rate magnitudes.</param>
        public void StrainRate(List<int> cellIndices, Span<double> faceVelNorm, double[,] faceVelTang, Span<double> cellVol, Span<double> outCellStrainRates)
        {
            StrainRate(CollectionsMarshal.AsSpan(cellIndices), faceVelNorm, faceVelTang, cellVol, outCellStrainRates);
        }
        /// <summary>
        /// Computes cell velocity strain rates from full face-normal and face-tangential velocities for a restricted cell list.
        /// </summary>
        /// <param name="cellIndexes">Cell indices to compute.</param>
        /// <param name="faceVelNorm">Face-normal velocity magnitudes.</param>
        /// <param name="faceVelTang">Face-tangential velocity magnitudes for both sides of each face.</param>
        /// <param name="cellVol">Cell-average wetted/flow thickness from FlowDepth or Eulerian depth.</param>
        /// <param name="outCellStrainRates">Output cell-center strain-rate magnitudes.</param>
        public void StrainRate(Span<int> cellIndexes, Span<double> faceVelNorm, double[,] faceVelTang, Span<double> cellVol, Span<double> outCellStrainRates)
        {
            Span<int> cells = cellIndexes;
            for (int i = 0; i < cells.Length; i++)
            {
                int c = cells[i];
                // Cell strain follows cell gradient velocity setting.
                if (cellVol[c] == 0d) { outCellStrainRates[c] = 0; continue; }
                outCellStrainRates[c] = StrainRate(c, faceVelNorm, faceVelTang);
            }
        }
        /// <summary>
        /// Computes cell-center velocity gradient strain-rate magnitude from full face-normal and face-tangential velocities.
        /// </summary>
        public double StrainRate(int cIdx, Span<double> faceVelNorm, double[,] faceVelTang)
        {
            Cell cell = _hmc.Mesh.Cells[cIdx];
            Span<int> faceIdxs = cell.Faces.Span;
            if (faceIdxs.Length < 3)
            {
                //If two points, then the Face line represents the whole cell.
                return 0;
            }

            double xL = 0, xR = 0; // x-component gradients.
            double yL = 0, yR = 0; // y-component gradients.
            for (int f = 0; f < faceIdxs.Length; f++)
            {
                int gIdx = faceIdxs[f];

                Segment fVec = _hmc.Mesh.FaceSegment(gIdx);

                Face face = _hmc.Mesh.Faces[gIdx];
                int alphaPIdx = face.cellA == cIdx ? 0 : 1;
                double dty = (1 - 2 * alphaPIdx) * fVec.DeltaY;
                double dtx = (1 - 2 * alphaPIdx) * fVec.DeltaX;
                
                // Tangential velocity for this cell's side: column 0 for cellA, column 1 for
                // cellB.
                ComputeFaceVelocityXY(in faceVelNorm[gIdx], faceVelTang[gIdx, alphaPIdx], in _hmc.FaceNormal[gIdx], out double faceVelX, out double faceVelY);

                xL += faceVelX * dty;
                xR -= faceVelX * dtx;
                yL += faceVelY * dty;
                yR -= faceVelY * dtx;
            }

            xL *= _hmc.CellAInv[cIdx]; xR *= _hmc.CellAInv[cIdx];
            yL *= _hmc.CellAInv[cIdx]; yR *= _hmc.CellAInv[cIdx];

            // xL = du/dx, xR = du/dy, yL = dv/dx and yR = dv/dy, so this is sqrt(2 ux² + 2 vy² +
            // (uy + vx)²). Pure shear u = y gives 1; solid rotation u = -y, v = x gives 0.
            return Math.Sqrt(2 * xL * xL + 2 * yR * yR + Math.Pow(xR + yL, 2));
        }
        #endregion
    }
    #endregion
    #region Face Methods
    /// <summary>Face-based computations on the mesh.</summary>
    public struct FaceCompute(HydraulicMeshComputer hmc)
    {
        private readonly HydraulicMeshComputer _hmc = hmc;

        /// <summary>Computes the pure formula for the water surface elevation (WSEL).</summary>
        /// <param name="f">The face index.</param>
        /// <param name="cellWSA">The WSEL at CellA.</param>
        /// <param name="cellWSB">The WSEL at CellB.</param>
        /// <param name="minZCellA">The minimum elevation at CellA.</param>
        /// <param name="minZCellB">The minimum elevation at CellB.</param>
        /// <param name="average">Determines whether the simple average should be returned.</param>
        public double WSEL_BenPure(int f, double cellWSA, double cellWSB, float minZCellA, float minZCellB, bool average)
        {
            Face face = _hmc.Faces[f];
            int cellIdxA = face.cellA;
            int cellIdxB = face.cellB;

            // Boundary face: the only neighbour's WS is returned unchanged.
            if (cellIdxB == -1) { return cellWSA; }

            int faceCellMaxWSIdx = 0;
            double faceMaxWSEL = 0;
            double faceMaxWSELZ, faceMinZ;

            if (cellWSA > cellWSB)
            {
                faceCellMaxWSIdx = cellIdxA;
                faceMaxWSEL = cellWSA;
                faceMaxWSELZ = minZCellA;
            }
            else
            {
                faceCellMaxWSIdx = cellIdxB;
                faceMaxWSEL = cellWSB;
                faceMaxWSELZ = minZCellB;
            }

            double deltaCellsMinZ = minZCellB - minZCellA;
            // The product is <= 0 when the cell with the higher water surface does not also have
            // the higher bed minimum, or when the minima or surfaces are equal; the higher WS is
            // returned. This return also keeps deltaCellsMinZ nonzero for the divisions below.
            if ((cellWSB - cellWSA) * deltaCellsMinZ <= 0) { return faceMaxWSEL; }
            deltaCellsMinZ = Math.Abs(deltaCellsMinZ);

            // Depth of water in the higher-WS cell above its own minimum elevation.
            double deltaMaxWSEL = faceMaxWSEL - faceMaxWSELZ;

            // Depth of at least twice the bed step counts as fully submerged. The result is the
            // higher WS, or the plain average when average is true.
            if (deltaMaxWSEL >= 2 * deltaCellsMinZ)
            {
                if (!average) { return faceMaxWSEL; }
                return (cellWSB + cellWSA) / 2f;
            }
            faceMinZ = Math.Min(cellWSA, cellWSB);
            double faceMinZMinusZMaxWSEL = faceMinZ - faceMaxWSELZ;

            // Example: minZ A = 10, minZ B = 11, WS A = 10.5, WS B = 11.4. The step is 1, the
            // depth 0.4, and 10.5 - 11 = -0.5, so the result is 10.5 + (0.16 - 0.25) / 2 = 10.455.
            double wsCritical = faceMinZ + (deltaMaxWSEL * deltaMaxWSEL - faceMinZMinusZMaxWSEL * faceMinZMinusZMaxWSEL) / (2 * deltaCellsMinZ);
            // Between one and two bed steps the result blends wsCritical toward faceMaxWSEL
            // linearly. The weights (2d - h) and (h - d) sum to d, so h = d gives wsCritical and h
            // = 2d gives faceMaxWSEL, matching the branch above when average is false. For d = 1
            // and h = 1.5 the two get equal halves.
            if (deltaMaxWSEL > deltaCellsMinZ) { return ((2 * deltaCellsMinZ - deltaMaxWSEL) * wsCritical + (deltaMaxWSEL - deltaCellsMinZ) * faceMaxWSEL) / (deltaCellsMinZ); }
            return wsCritical;
        }
        /// <summary>Computes the face water surface elevations on both sides of a face.</summary>
        public FaceValues WSEL_BenPrev(int fIdx, float cellWSA, float cellWSB, float minZCellA, float minZCellB, float minZFace)
        {
            FaceValues retn;
            Mesh mesh = _hmc.Mesh;
            Face face = mesh.Faces[fIdx];
            int cellIdxA = face.cellA;
            int cellIdxB = face.cellB;

            bool cellAVirt = mesh.CellIsVirtual(cellIdxA);
            bool cellBVirt = mesh.CellIsVirtual(cellIdxB);

            // Virtual cells take the face's minimum elevation as their bed minimum. If both cells
            // are virtual, only A is replaced.
            if (cellAVirt) { minZCellA = minZFace; }
            else if (cellBVirt) { minZCellB = minZFace; }

            // A cell within 0.001 of its bed minimum counts as dry.
            bool cellAAtMin = cellWSA <= (double)minZCellA + .001;
            bool cellBAtMin = cellWSB <= (double)minZCellB + .001;

            // Perimeter faces always leave through here, each side keeping its own cell's WS
            // unless that cell is dry.
            if((cellAAtMin || cellBAtMin) || mesh.FaceIsPerimeter(fIdx))
            {
                //If the cell WSEL is equal to the min, then the cell is dry. The WSEL at the other cell
                //is not to be averaged. Instead, it is hydraulically separate and the average ws for
                //the dry cell is the one that exists at the face. This is because the shallow/exposed
                //surface does not contract the wsel in the cell from the face.
                if(cellAAtMin) { retn.ValueA = (float)FaceValues.InvalidValue; }
                else { retn.ValueA = cellWSA; }
                if(cellBAtMin) { retn.ValueB = (float)FaceValues.InvalidValue; }
                else { retn.ValueB = cellWSB; }
                retn.HydraulicConnection = HydraulicConnection.None;

                return retn;
            }
            else if(cellWSA <= minZFace && cellWSB <= minZFace)
            {
                //We can assume that wsel > (minZCell*), so because this is a shallow face and the face
                //is warmer/waterer than the neighboring cells, we don't care that one cell is wetter
                //than the other. We only care that they are separated hydraulically by the face.
                retn.ValueA = cellWSA;
                // Both surfaces are at or below the face minimum, so the face separates them and
                // each side keeps its own WS.
                retn.ValueB = cellWSB;
                retn.HydraulicConnection = HydraulicConnection.None;
                return retn;
            }

            int faceCellMaxWSIdx = 0;
            float faceMaxWSEL = 0;
            float faceMaxWSELZ;

            if(cellWSA > cellWSB)
            {
                faceCellMaxWSIdx = cellIdxA;
                faceMaxWSEL = cellWSA;
                faceMaxWSELZ = minZCellA;
            }
            else
            {
                faceCellMaxWSIdx = cellIdxB;
                faceMaxWSEL = cellWSB;
                faceMaxWSELZ = minZCellB;
            }

            //Compute relative properties
            float deltaCellsMinZ = minZCellB - minZCellA;
            if ((cellWSB - cellWSA) * deltaCellsMinZ <= 0)
            {
                //The minimum elevations of the two adjacent cells are flipped from what initially
                //attributes the recorded higher water surface. This means that water levels between
                //two cells do not flow into the other cell. Instead, the average is returned. This
                //case can be considered as Backfill.
                retn.ValueA = faceMaxWSEL;
                retn.ValueB = faceMaxWSEL;
                retn.HydraulicConnection = HydraulicConnection.Backfill;
            }
            else
            {
                deltaCellsMinZ = Math.Abs(deltaCellsMinZ);

                float deltaMaxWSEL = faceMaxWSEL - faceMaxWSELZ;

                if (deltaMaxWSEL >= 2 * deltaCellsMinZ)
                {
                    //This face is negative, meaning that the higher water surface will simply
                    //fill the deeper of the two cells. This will likely happen on the edges
                    //of a Rated Cell, but can happen anywhere. This is the opposite of Backfill
                    //because before the deeper cell was simply filled due to the higher WSEL.
                    //Now the shorter WSEL will be that value and the deeper cell will end up filling
                    //the shallower cell.
                    retn.ValueA = faceMaxWSEL;
                    retn.ValueB = faceMaxWSEL;
                    retn.HydraulicConnection = HydraulicConnection.DownhillDeep;
                }
                else
                {
                    float faceMinZ = Math.Min(cellWSA, cellWSB);
                    // Unlike WSEL_BenPure, the lower WS is raised to the face minimum elevation
                    // before the critical-depth formula, so a face crest above the lower surface
                    // sets the reference.
                    float faceWSELMax = Math.Max(minZFace, faceMinZ);

                    float faceMinZMinusZMaxWSEL = faceWSELMax - faceMaxWSELZ;

                    float wsCritical = faceWSELMax + (deltaMaxWSEL * deltaMaxWSEL - faceMinZMinusZMaxWSEL * faceMinZMinusZMaxWSEL) / (2 * deltaCellsMinZ);

                    if (deltaMaxWSEL > deltaCellsMinZ)
                    {
                        wsCritical = ((2 * deltaCellsMinZ - deltaMaxWSEL) * wsCritical + (deltaMaxWSEL - deltaCellsMinZ) * faceMaxWSEL) / (deltaCellsMinZ);
                        retn.HydraulicConnection = HydraulicConnection.DownhillIntermediate;
                    }
                    else { retn.HydraulicConnection = HydraulicConnection.DownhillShallow; }

                    retn.ValueA = wsCritical;
                    retn.ValueB = wsCritical;
                }
            }
            return retn;
        }
        /// <summary>Computes the adjusted face water surface elevations from cell water surface elevations.</summary>
        public FaceValues WSEL_Adjusted(int fIdx, Span<float> cellWSEL, MeshPropertyTables props)
        {
            Face face = _hmc.Faces[fIdx];
            float cellMinElevationA = props.CellMinElevation(face.cellA);
            float cellMinElevationB = face.cellB == -1 ? (float)FaceValues.InvalidValue : props.CellMinElevation(face.cellB);
            float faceMinElevation = props.FaceMinElevation(fIdx);
            float cellWSELA = cellWSEL[face.cellA];
            float cellWSELB = face.cellB == -1 ? (float)FaceValues.InvalidValue : cellWSEL[face.cellB];
            return WSEL_Adjusted(fIdx, cellWSELA, cellWSELB, cellMinElevationA, cellMinElevationB, faceMinElevation);
        }
        /// <summary>Computes the adjusted face water surface elevations from the two cell water surface elevations.</summary>
        public FaceValues WSEL_Adjusted(int fIdx, float cellWSA, float cellWSB, MeshPropertyTables props)
        {
            Face face = _hmc.Faces[fIdx];
            float cellMinElevationA = props.CellMinElevation(face.cellA);
            float cellMinElevationB = face.cellB == -1 ? (float)FaceValues.InvalidValue : props.CellMinElevation(face.cellB);
            float faceMinElevation = props.FaceMinElevation(fIdx);
            return WSEL_Adjusted(fIdx, cellWSA, cellWSB, cellMinElevationA, cellMinElevationB, faceMinElevation);
        }
        /// <summary>Computes the adjusted face water surface elevations on both sides of a face.</summary>
        public FaceValues WSEL_Adjusted(int f, float cellWSA, float cellWSB, float minZCellA, float minZCellB, float minZFace)
        {
            FaceValues retn;
            Mesh mesh = _hmc.Mesh;
            Face face = mesh.Faces[f];
            int cellIdxA = face.cellA;
            int cellIdxB = face.cellB;
            
            // A cell within 0.001 of its bed minimum counts as dry; the comparison is done in
            // double.
            bool cellAAtMin = cellWSA <= (double)minZCellA + .001;
            bool cellBAtMin = cellWSB <= (double)minZCellB + .001;

            if ((cellAAtMin || cellBAtMin) || mesh.FaceIsPerimeter(f))
            {
                //If the cell WSEL is equal to the min, then the cell is dry. The WSEL at the other cell
                //is not to be averaged. Instead, it is hydraulically separate and the average ws for
                //the dry cell is the one that exists at the face. This is because the shallow/exposed
                //surface does not contract the wsel in the cell from the face.
                if (cellAAtMin || mesh.CellIsVirtual(cellIdxA)) { retn.ValueA = (float)FaceValues.InvalidValue; }
                else { retn.ValueA = cellWSA; }
                // In this branch a virtual cell's side is reported invalid even when its WS is
                // above its minimum.
                if (cellBAtMin || mesh.CellIsVirtual(cellIdxB)) { retn.ValueB = (float)FaceValues.InvalidValue; }
                else { retn.ValueB = cellWSB; }
                retn.HydraulicConnection = HydraulicConnection.None;

                return retn;
            }
            else if (cellWSA <= minZFace && cellWSB <= minZFace)
            {
                //We can assume that wsel > (minZCell*), so because this is a shallow face and the face
                //is warmer/waterer than the neighboring cells, we don't care that one cell is wetter
                //than the other. We only care that they are separated hydraulically by the face.
                retn.ValueA = cellWSA;
                retn.ValueB = cellWSB;
                retn.HydraulicConnection = HydraulicConnection.None;
                return retn;
            }

            int faceCellMaxWSIdx = 0;
            float faceMaxWSEL, faceMinWSEL;
            float faceMaxWSELZ;

            if (cellWSA > cellWSB)
            {
                faceCellMaxWSIdx = cellIdxA;
                faceMaxWSEL = cellWSA;
                faceMinWSEL = cellWSB;
                faceMaxWSELZ = minZCellA;
            }
            else
            {
                faceCellMaxWSIdx = cellIdxB;
                faceMaxWSEL = cellWSB;
                faceMinWSEL = cellWSA;
                faceMaxWSELZ = minZCellB;
            }

            //Compute relative properties
            float deltaCellsMinZ = minZCellB - minZCellA;
            // Tested before the Abs below, since the sign of the bed step matters. Equal bed
            // minima give a zero product, so they always take the Levee or Backfill branch, and
            // the divisions by deltaCellsMinZ further down never see zero.
            bool isBackfill = (cellWSB - cellWSA) * deltaCellsMinZ <= 0;

            deltaCellsMinZ = Math.Abs(deltaCellsMinZ);

            float deltaMaxWSEL = faceMaxWSEL - faceMaxWSELZ;

            float faceMinZ = Math.Max(minZFace, faceMinWSEL);

            float faceMinZMinusZMaxWSEL = faceMinZ - faceMaxWSELZ;

            // Always positive here: the earlier return handles both surfaces at or below minZFace,
            // so the higher WS is above the face minimum.
            float elevationCellDif = faceMaxWSEL - minZFace;
            bool capUsed;
            // Only the cap flag from this call feeds the levee test.
            AvgWaterSurfaceWithCritCheck(cellWSA, cellWSB, faceMaxWSEL, minZFace, out capUsed);
            float wsLimit = faceMaxWSEL;
            // A levee needs two things: the average WS does not exceed the two-thirds critical
            // level, and the higher cell's depth is more than twice its head over the face
            // minimum. Example: WS 12 over a cell minimum of 8 (depth 4), face minimum 10.5 (head
            // 1.5), other WS 10.6. Then 4 / 1.5 ≈ 2.67 > 2, and the average 11.3 does not exceed
            // 10.5 + 1.5 * 2/3 = 11.5.
            bool isLevee = capUsed && (double)deltaMaxWSEL / (double)elevationCellDif > 2d;
            if (isLevee || isBackfill)
            {
                // Levee is tested before Backfill, so a face meeting both conditions is reported
                // as Levee.
                if (isLevee)
                {
                    // The higher-WS side gets its own WS (wsLimit) and the other side keeps its
                    // cell's WS, so the two sides differ.
                    if (cellIdxA != faceCellMaxWSIdx)
                    {
                        retn.ValueA = cellWSA;
                        retn.ValueB = wsLimit;
                    }
                    else
                    {
                        retn.ValueA = wsLimit;
                        retn.ValueB = cellWSB;
                    }
                    retn.HydraulicConnection = HydraulicConnection.Levee;
                }
                else 
                {
                    retn.ValueA = wsLimit;
                    retn.ValueB = wsLimit;
                    retn.HydraulicConnection = HydraulicConnection.Backfill; 
                }
            }
            else if(deltaMaxWSEL >= 2 * deltaCellsMinZ)
            {
                // Unlike WSEL_BenPrev, DownhillDeep here reports the average of both cells, not
                // the higher WS.
                float ws = (cellWSB + cellWSA) / 2f;
                retn.ValueA = ws;
                retn.ValueB = ws;
                retn.HydraulicConnection = HydraulicConnection.DownhillDeep;
            }
            else
            {
                // faceMinZ here is the lower WS raised to the face minimum elevation, as in
                // WSEL_BenPrev.
                float wsCritical = faceMinZ + (deltaMaxWSEL * deltaMaxWSEL - faceMinZMinusZMaxWSEL * faceMinZMinusZMaxWSEL) / (2 * deltaCellsMinZ);

                if (deltaMaxWSEL > deltaCellsMinZ)
                {
                    wsCritical = ((2 * deltaCellsMinZ - deltaMaxWSEL) * wsCritical + (deltaMaxWSEL - deltaCellsMinZ) * wsLimit) / deltaCellsMinZ;
                    retn.HydraulicConnection = HydraulicConnection.DownhillIntermediate;
                }
                else { retn.HydraulicConnection = HydraulicConnection.DownhillShallow; }

                retn.ValueA = wsCritical;
                retn.ValueB = wsCritical;
            }
            return retn;
        }
        /// <summary>Computes the face water surface elevations using the given mode.</summary>
        public FaceValues WSEL(int fIdx, Span<float> cellWSEL, MeshPropertyTables props, FaceWaterSurfaceMode wsMode = FaceWaterSurfaceMode.Adjusted) 
        {
            Face face = _hmc.Mesh.Faces[fIdx];
            // Boundary faces skip the min-elevation tables. They return cellA's WS on side A,
            // InvalidValue on side B, and no hydraulic connection.
            if (face.cellB == -1)
            {
                float cellWSEL_S = cellWSEL[face.cellA];
                FaceValues retnS = new() { ValueA = cellWSEL_S, ValueB = (float)FaceValues.InvalidValue, HydraulicConnection = HydraulicConnection.None};
                return retnS;
            }
            float cellMinElevationA = props.CellMinimumElevations[face.cellA];
            float cellMinElevationB = props.CellMinimumElevations[face.cellB];
            float faceMinElevation = props.FaceMinimumElevations[fIdx];

            if (wsMode == FaceWaterSurfaceMode.Adjusted)
            {
                return WSEL_Adjusted(fIdx, cellWSEL[face.cellA], cellWSEL[face.cellB], cellMinElevationA, cellMinElevationB, faceMinElevation);
            }
            // Any mode other than Adjusted goes through WSEL_BenPrev.
            return WSEL_BenPrev(fIdx, cellWSEL[face.cellA], cellWSEL[face.cellB], cellMinElevationA, cellMinElevationB, faceMinElevation);

        }
        /// <summary>
        /// Returns the average of the two cell water surfaces, or the critical water surface when that is higher.
        /// </summary>
        private float AvgWaterSurfaceWithCritCheck(float cellWSA, float cellWSB, float maxWSEL, float minZFace, out bool wasCritCapUsed)
        {
            float avgws = (cellWSA + cellWSB) / 2f;
            // The critical level is two thirds of the head above the face minimum. With maxWSEL 12
            // and face minimum 9 it is 9 + 3 * 2/3 = 11, so an average of 10.75 returns 11 with
            // the flag set. A tie also returns the critical level.
            float critWS = (maxWSEL - minZFace) * (2f / 3f) + minZFace;
            if (avgws > critWS)
            {
                wasCritCapUsed = false;
                return avgws;
            }
            else
            {
                wasCritCapUsed = true;
                return critWS;
            }
        }
        /// <summary>Computes the face water surface elevation used by the engine.</summary>
        /// <param name="fIdx">The face index.</param>
        /// <param name="cellElevations">Cell water surface elevations.</param>
        /// <param name="facePinned">Pinned face water surface elevations; may be empty.</param>
        /// <param name="faceVelocity">Face velocities.</param>
        /// <param name="method">The face elevation method.</param>
        /// <param name="props">The mesh property tables.</param>
        public double WSEL_Engine(int fIdx, Span<double> cellElevations, Span<double> facePinned, Span<double> faceVelocity, FaceElevationMethod method, MeshPropertyTables props)
        {
            Face face = _hmc.Mesh.Faces[fIdx];
            double globalWSEL;
            double cellWSEL_A = cellElevations[face.cellA];
            if (face.cellB != -1)
            {
                double cellWSEL_B;
                if (method == FaceElevationMethod.Upwind)
                {
                    // Positive face velocity means flow from cellA toward cellB, so cellA is
                    // upwind. Zero velocity uses the higher WS.
                    if (faceVelocity[fIdx] > 0) { globalWSEL = cellWSEL_A; }
                    else if (faceVelocity[fIdx] < 0) { cellWSEL_B = cellElevations[face.cellB]; globalWSEL = cellWSEL_B; }
                    else
                    {
                        cellWSEL_B = cellElevations[face.cellB];
                        globalWSEL = Math.Max(cellWSEL_A, cellWSEL_B);
                    }
                }
                else if (method == FaceElevationMethod.Ben)
                {
                    cellWSEL_B = cellElevations[face.cellB];
                    float minCellElevA = props.CellMinimumElevations[face.cellA];
                    float minCellElevB = props.CellMinimumElevations[face.cellB];
                    globalWSEL = WSEL_BenPure(fIdx, cellWSEL_A, cellWSEL_B, minCellElevA, minCellElevB, false);
                }
                else if (method == FaceElevationMethod.BenOrUpwind)
                {
                    if (faceVelocity[fIdx] > 0) { globalWSEL = cellWSEL_A; }
                    else if (faceVelocity[fIdx] < 0) { cellWSEL_B = cellElevations[face.cellB]; globalWSEL = cellWSEL_B; }
                    else
                    {
                        cellWSEL_B = cellElevations[face.cellB];
                        globalWSEL = Math.Max(cellWSEL_A, cellWSEL_B);
                    }
                    cellWSEL_B = cellElevations[face.cellB];
                    float minCellElevA = props.CellMinimumElevations[face.cellA];
                    float minCellElevB = props.CellMinimumElevations[face.cellB];
                    // Takes the lower of the upwind value and WSEL_BenPure, so the result never
                    // exceeds either.
                    globalWSEL = Math.Min(globalWSEL, WSEL_BenPure(fIdx, cellWSEL_A, cellWSEL_B, minCellElevA, minCellElevB, false));
                }
                else if (method == FaceElevationMethod.BenAverage)
                {
                    cellWSEL_B = cellElevations[face.cellB];
                    float minCellElevA = props.CellMinimumElevations[face.cellA];
                    float minCellElevB = props.CellMinimumElevations[face.cellB];
                    globalWSEL = WSEL_BenPure(fIdx, cellWSEL_A, cellWSEL_B, minCellElevA, minCellElevB, true);
                }
                else if (method == FaceElevationMethod.Max)
                {
                    cellWSEL_B = cellElevations[face.cellB];
                    globalWSEL = Math.Max(cellWSEL_A, cellWSEL_B);
                }
                else if (method == FaceElevationMethod.Average)
                {
                    cellWSEL_B = cellElevations[face.cellB];
                    globalWSEL = 0.5 * (cellWSEL_A + cellWSEL_B);
                }
                else if (method == FaceElevationMethod.Constant)
                {
                    // Constant always yields 0, whatever the cell values.
                    globalWSEL = 0;
                }
                else { throw new Exception("Bad FaceElevationMethod"); }
            }
            else if (facePinned.Length > 0 && facePinned[fIdx] != (float)FaceValues.InvalidValue)
            {
                // A boundary face with a pinned value gets the average of that value and cellA's
                // WS. An empty facePinned or an InvalidValue entry falls through to cellA's WS
                // alone.
                globalWSEL = 0.5 * (facePinned[fIdx] + cellWSEL_A);
            }
            else { globalWSEL = cellWSEL_A; }

            return globalWSEL;
        }
        /// <summary>Computes a face value from the values of its two cells.</summary>
        public float Scalar_FromCells(int fIdx, Span<float> cellValues)
        {
            Face face = _hmc.Faces[fIdx];
            // Interior faces only: cellB == -1 would index cellValues at -1 and throw. If both
            // values are invalid, b (invalid) is returned.
            float a = cellValues[face.cellA];
            float b = cellValues[face.cellB];
            if(a == (float)FaceValues.InvalidValue) { return b; }
            if(b == (float)FaceValues.InvalidValue) { return a; }
            else { return (a + b) / 2f; }
        }
        // Momentum Support
        /// <summary>Computes the two velocity coefficients for stencils on both cells around a face.</summary>
        public void ComputeStencils(int fidx, out FaceVelocityCoef stencilA, out FaceVelocityCoef stencilB)
        {
            stencilA = default;
            stencilB = default;

            Face f = _hmc.Faces[fidx];

            Cell cellA = _hmc.Cells[f.cellA];
            int faceAccwIdx = cellA.NextCWFaceByGlobalIndex(fidx);
            int faceAcwIdx = cellA.NextCCWFaceByGlobalIndex(fidx);

            stencilA.AddFaceNormal(_hmc.FaceNormal[faceAccwIdx]);
            stencilA.AddFaceNormal(_hmc.FaceNormal[faceAcwIdx]);
            stencilA.AddFaceNormal(_hmc.FaceNormal[fidx]);
            stencilA.Complete();

            if(f.cellB != -1)
            {
                Cell cellB = _hmc.Cells[f.cellB];
                int faceBccwIdx = cellB.NextCWFaceByGlobalIndex(fidx);
                int faceBcwIdx = cellB.NextCCWFaceByGlobalIndex(fidx);

                stencilB.AddFaceNormal(_hmc.FaceNormal[faceBccwIdx]);
                stencilB.AddFaceNormal(_hmc.FaceNormal[faceBcwIdx]);
                stencilB.AddFaceNormal(_hmc.FaceNormal[fidx]);
                stencilB.Complete();

                return;
            }

            // Boundary faces: stencilB holds only this face's own normal.
            stencilB.AddFaceNormal(_hmc.FaceNormal[fidx]);
            stencilB.Complete();
        }

        /// <summary>Computes the perpendicular cell-averaged velocity at each side of a face.</summary>
        /// <param name="fIdx">The face index.</param>
        /// <param name="perpendicularFaceVelocities">Perpendicular face velocities for every face in the mesh.</param>
        /// <param name="faceWSs">Face water surface elevation values for every face in mesh.</param>
        public (Vector uvA, Vector uvB) Vector_CAveragedStencil(int fIdx, Span<float> perpendicularFaceVelocities, Span<FaceValues> faceWSs)
        {
            Span<float> perpVels = perpendicularFaceVelocities;
            Face f = _hmc.Faces[fIdx];
            Vector fNormal = _hmc.FaceNormal[fIdx];
            float fVel = perpVels[fIdx];

            // Aspects for both sides of the face.
            FaceVelocityCoef stencilA, stencilB;
            ComputeStencils(fIdx, out stencilA, out stencilB);

            Cell cellA = _hmc.Cells[f.cellA];
            int faceAccwIdx = cellA.NextCWFaceByGlobalIndex(fIdx);
            int faceAcwIdx = cellA.NextCCWFaceByGlobalIndex(fIdx);


            Vector ccwFaceNormal = _hmc.FaceNormal[faceAccwIdx];
            Vector cwFaceNormal = _hmc.FaceNormal[faceAcwIdx];

            float accwFVel = perpVels[faceAccwIdx];
            float acwFVel = perpVels[faceAcwIdx];

            bool ccwConnected = faceWSs[faceAccwIdx].IsHydraulicallyConnected;
            bool cwConnected = faceWSs[faceAcwIdx].IsHydraulicallyConnected;

            Vector uvA = Vector_CStencil(stencilA, fNormal, fVel, ccwFaceNormal, accwFVel, ccwConnected, cwFaceNormal, acwFVel, cwConnected);

            int cellBIdx = f.cellB;
            // Boundary face: side B is reported as zero.
            if (cellBIdx == -1) { return (uvA, Vector.Zero); }

            Cell cellB = _hmc.Cells[cellBIdx];
            int faceBccwIdx = cellB.NextCWFaceByGlobalIndex(fIdx);
            int faceBcwIdx = cellB.NextCCWFaceByGlobalIndex(fIdx);

            Vector ccwFaceNormalB = _hmc.FaceNormal[faceBccwIdx];
            Vector cwFaceNormalB = _hmc.FaceNormal[faceBcwIdx];

            float accwFVelB = perpVels[faceBccwIdx];
            float acwFVelB = perpVels[faceBcwIdx];

            bool ccwConnectedB = faceWSs[faceBccwIdx].IsHydraulicallyConnected;
            bool cwConnectedB = faceWSs[faceBcwIdx].IsHydraulicallyConnected;

            Vector uvB = Vector_CStencil(stencilB, fNormal, fVel, ccwFaceNormalB, accwFVelB, ccwConnectedB, cwFaceNormalB, acwFVelB, cwConnectedB);

            // On a connected face both sides report the mean of the two side velocities.
            if (faceWSs[fIdx].IsHydraulicallyConnected)
            {
                Vector uvMean = new((uvA.X + uvB.X) / 2, (uvA.Y + uvB.Y) / 2);
                return (uvMean, uvMean);
            }

            return (uvA, uvB);
        }

        /// <summary>
        /// Produces a single cell-averaged stencil like <see cref="Vector_CAveragedStencil(int, Span{float}, Span{FaceValues})"/>
        /// for a specific stencil computed from face normals. This is used for computing combined cell velocities.
        /// </summary>
        public Vector Vector_CStencil(FaceVelocityCoef coefMatrix, Vector faceNormal, float faceVelocity,
            Vector cwFaceNormal, float cwFaceVelocity, bool cwFaceConnected, Vector ccwFaceNormal, float ccwFaceVelocity, bool ccwFaceConnected)
        {
            // alignNorm is the face normal rotated a quarter turn clockwise, i.e. the face
            // tangent.
            Vector alignNorm = new(faceNormal.Y, -faceNormal.X);

            double alignCoef = 0;
            // Without any connected neighbour face the tangential part stays zero, and only the
            // face's own normal velocity is returned.
            if (cwFaceConnected | ccwFaceConnected)
            {
                double sumNX = cwFaceNormal.X * cwFaceVelocity;
                double sumNY = cwFaceNormal.Y * cwFaceVelocity;

                sumNX += ccwFaceNormal.X * ccwFaceVelocity;
                sumNY += ccwFaceNormal.Y * ccwFaceVelocity;

                sumNX += faceNormal.X * faceVelocity;
                sumNY += faceNormal.Y * faceVelocity;

                double localVelX = coefMatrix.A22 * sumNX - coefMatrix.A12 * sumNY;
                double localVelY = -coefMatrix.A12 * sumNX + coefMatrix.A11 * sumNY;

                // Only the tangential projection of the reconstructed velocity is kept; the normal
                // part is always the face's own velocity. Example: normal (1, 0), face velocity 2,
                // reconstruction (2, 1). Then alignNorm is (0, -1) and alignCoef is -1, so the
                // result is (2, 0) + (0, 1) = (2, 1).
                alignCoef = localVelX * alignNorm.X + localVelY * alignNorm.Y;
            }

            Vector alignedNormParallel = new(alignCoef * alignNorm.X, alignCoef * alignNorm.Y);
            Vector faceNormParallel = new(faceVelocity * faceNormal.X, faceVelocity * faceNormal.Y);

            return new(faceNormParallel.X + alignedNormParallel.X, faceNormParallel.Y + alignedNormParallel.Y);
        }
        /// <summary>Computes the true/real shear vector from bidirectionally accurate true face velocities.</summary>
        /// <remarks>Assumes all velocity vectors are bidirectionally accurate/real.</remarks>
        /// <param name="faceTrueVels">Face bidirectional velocities. A -1 on an inverted face, or -1 striaght-up wrong on a single-cell face.</param>
        public Vector[] TrueShear(Span<Vector> faceTrueVels, Span<float> faceMann, Span<float> faceHydrRad, UnitSystem units)
        {
            Vector[] retn = new Vector[_hmc.FaceCount];
            TrueShear(faceTrueVels, faceMann, faceHydrRad, units, retn);
            return retn;
        }
        /// <summary>Computes the true shear vector for every face.</summary>
        /// <param name="faceTrueVels">Face bidirectional velocities. A -1 on an inverted face, or -1 striaght-up wrong on a single-cell face.</param>
        public void TrueShear(Span<Vector> faceTrueVels, Span<float> faceMann, Span<float> faceHydrRad, UnitSystem units, Span<Vector> outShear)
        {
            double gamFactor = GetShearGamma(units);
            for(int i = 0; i < _hmc.FaceCount; i++)
            {
                outShear[i] = TrueShear(faceTrueVels[i], faceMann[i], faceHydrRad[i], gamFactor);
            }
        }
        /// <summary>Computes the true shear vector of a single face.</summary>
        /// <exception cref="NotImplementedException"></exception>
        public Vector TrueShear(Vector faceTrueVel, float n, float faceHydRadius, UnitSystem units)
        {
            double gamFactor = GetShearGamma(units);
            return TrueShear(faceTrueVel, n, faceHydRadius, gamFactor);
        }
        private Vector TrueShear(Vector faceTrueVel, float n, float faceHydRadius, double gammaFactor)
        {

            double trueVelX = faceTrueVel.X;
            double trueVelY = faceTrueVel.Y;

            // Zero velocity or zero hydraulic radius returns zero before the root is taken.
            if ((trueVelX == 0 && trueVelY == 0) || faceHydRadius == 0) { return Vector.Zero; }

            // Same form as NormalShear, applied to each component separately.
            double sXval = gammaFactor * trueVelX * trueVelX * n * n / Math.Pow(faceHydRadius, 1.0 / 3.0);
            double sYval = gammaFactor * trueVelY * trueVelY * n * n / Math.Pow(faceHydRadius, 1.0 / 3.0);

            return new(sXval, sYval);
        }

        private static double GetShearGamma(UnitSystem units)
        {
            // The unit system selects the weight factor. Any system other than SI and ENGLISH
            // throws NotImplementedException.
            if (units == UnitSystem.SI)
            {
                return siGamma;
            }
            if (units == UnitSystem.USCustomary)
            {
                return 28.258361123740826;
            }
            throw new NotImplementedException();
        }
        /// <summary>Computes the normal shear stress for every face.</summary>
        /// <exception cref="NotImplementedException"></exception>
        public float[] NormalShear(Span<float> faceNormalVels, Span<float> faceMann, Span<float> faceHydrRad, UnitSystem units)
        {
            float[] retn = new float[_hmc.FaceCount];
            NormalShear(faceNormalVels, faceMann, faceHydrRad, retn, units);
            return retn;
        }
        /// <summary>Computes the normal shear stress for every face.</summary>
        public void NormalShear(Span<float> faceNormalVels, Span<float> faceMann, Span<float> faceHydrRad, Span<float> outShear, UnitSystem units)
        {
            double gamFactor = GetShearGamma(units);
            for (int i = 0; i < _hmc.FaceCount; i++)
            {
                outShear[i] = NormalShear(faceNormalVels[i], faceMann[i], faceHydrRad[i], gamFactor);
            }
        }
        /// <summary>
        /// Compute Normal Shear stress from a single face.
        /// </summary>
        /// <exception cref="NotImplementedException"></exception>
        public float NormalShear(float faceNormalVel, float n, float faceHydRadius, UnitSystem units)
        {
            double gamFactor = GetShearGamma(units);
            return NormalShear(faceNormalVel, n, faceHydRadius, gamFactor);
        }
        private static float NormalShear(float vel, float n, float hRad, double gammaFactor)
        {
            // Zero velocity or zero hydraulic radius returns 0 before the root is taken.
            if (vel == 0 || hRad == 0) { return 0; }
            // τ = γ v² n² / R^(1/3), so the sign of vel does not reach the result. With γ = 9810,
            // v = 2, n = 0.03 and R = 1 this gives 9810 × 4 × 0.0009 = 35.316.
            return (float)(gammaFactor * vel * vel * n * n / Math.Pow(hRad, 1.0 / 3.0));
        }

        /// <summary>
        /// Computes tangential face velocities.
        /// </summary>
        /// <param name="faceNorm">Normal face velocities.</param>
        /// <param name="faceTang">The tangential velocities.</param>
        public void Tangential(Memory<double> faceNorm, Memory<double> faceTang) => _hmc.FaceTangential.H.Product(faceNorm, faceTang);
        /// <summary>
        /// Computes tangential face velocity on one face.
        /// </summary>
        /// <param name="fIdx">The face index.</param>
        /// <param name="faceNorm">Normal face velocities.</param>
        public double Tangential(int fIdx, Span<double> faceNorm) => _hmc.FaceTangential.H.ProductRow(faceNorm, fIdx);

        /// <summary>Computes the tangential velocities on both sides of a face.</summary>
        public (double A, double B) TangentialSides(int fIdx, Span<double> faceAreas, Span<double> faceNorm) => TangentialSides(fIdx, faceAreas[fIdx], faceNorm);
        /// <summary>Computes the tangential velocities on both sides of a face.</summary>
        public (double A, double B) TangentialSides(int fIdx, double faceArea, Span<double> faceNorm)
        {
            FaceTangential fTang = _hmc.FaceTangential;
            // A positive face area uses the shared H operator for both sides. A zero or negative
            // area evaluates the A and B operators separately.
            if (faceArea > 0) 
            { 
                double avgTang = fTang.H.ProductRow(faceNorm, fIdx); 
                return (avgTang, avgTang);
            }
            double left = fTang.A.ProductRow(faceNorm, fIdx);
            double right = fTang.B.ProductRow(faceNorm, fIdx);
            return (left, right);
        }
        /// <summary>Computes the tangential velocity on side A of a face.</summary>
        public double TangentialSideA(int fIdx, Span<double> faceNorm) => _hmc.FaceTangential.A.ProductRow(faceNorm, fIdx);
        /// <summary>Computes the tangential velocity on side B of a face.</summary>
        public double TangentialSideB(int fIdx, Span<double> faceNorm) => _hmc.FaceTangential.B.ProductRow(faceNorm, fIdx);
        #endregion
    }
    #region Node Methods
    /// <summary>Node (facepoint) based computations on the mesh.</summary>
    public partial struct NodeCompute(HydraulicMeshComputer hmc)
    {
        private readonly HydraulicMeshComputer _hmc = hmc;
        /// <summary>Gets the mesh being computed on.</summary>
        public Mesh Mesh => _hmc.Mesh;
        /// <summary>Computes a node value from face values using a planar regression.</summary>
        public float Scalar_FromFaces(int nIdx, Span<float> faceValues, Func<int, Point> getFaceApplicationPoint)
        {
            FacePoint facePt = _hmc.Mesh.FacePoints[nIdx];

            PlanarRegression nodeFitPlane = new(facePt.Point);
            foreach (int fIdx in facePt.Faces)
            {
                float faceValue = faceValues[fIdx];

                if (faceValue != (float)FaceValues.InvalidValue)
                {
                    nodeFitPlane.Add(getFaceApplicationPoint(fIdx), faceValue);
                }
            }

            if (nodeFitPlane.Count == 0) { return (float)FaceValues.InvalidValue; }
            return (float)nodeFitPlane.SolveZ();
        }
        /// <summary>Computes node values from face values.</summary>
        public float[] Scalar_FromFaces(Span<float> faceScalarValues, SpatialAveragingMode mode)
        {
            float[] retn = new float[_hmc.Mesh.NodeCount];
            Scalar_FromFaces(faceScalarValues, mode, retn);
            return retn;
        }
        /// <summary>Computes node values from face values.</summary>
        /// <exception cref="ArgumentException"></exception>
        /// <exception cref="NotSupportedException"></exception>
        public void Scalar_FromFaces<T>(Span<T> faceScalarValues, SpatialAveragingMode mode, Span<T> outNodeValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            // outNodeValues must hold exactly one entry per facepoint.
            if (outNodeValues.Length != _hmc.Mesh.FacePointCount)
            {
                throw new ArgumentException("outNodeValues wrong size.");
            }
            if (mode == SpatialAveragingMode.SimpleAverage)
            {
                Scalar_FromFaces_SpatialAverage(faceScalarValues, outNodeValues);
            }
            else if (mode == SpatialAveragingMode.PlanarRegression)
            {
                Scalar_FromFaces_PlanarZ(faceScalarValues, outNodeValues);
            }
            else
            {
                throw new NotSupportedException();
            }
        }
        /// <summary>Computes node values as spatial averages of face values.</summary>
        public void Scalar_FromFaces_SpatialAverage<T>(Span<T> faceScalarValues, Span<T> outNodeValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            for (int i = 0; i < _hmc.Mesh.NodeCount; i++)
            {
                outNodeValues[i] = Scalar_FromFaces_SpatialAverage(i, faceScalarValues);
            }
        }
        public void Scalar_FromFaces_PlanarZ<T>(Span<T> faceScalarValues, Span<T> outNodeValues) where T: unmanaged, IBinaryFloatingPointIeee754<T>
        {
            PlanarRegression pr = new();
            for (int i = 0; i < _hmc.Mesh.NodeCount; i++)
            {
                outNodeValues[i] = Scalar_FromFaces_PlanarZ(i, faceScalarValues, pr);
            }
        }

        /// <summary>Applies global water surface elevations from faces to FacePoints.</summary>
        /// <param name="nIdx">The <see cref="FacePoint"/> index to use. </param>
        /// <param name="globalFaceWSEL">Global WSEL from faces.</param>
        public float[] WSEL_Global(int nIdx, Span<FaceValues> globalFaceWSEL)
        {
            FacePoint fp = _hmc.Mesh.FacePoints[nIdx];
            float[] retn = new float[fp.Faces.Count];
            WSEL_Global(nIdx, globalFaceWSEL, retn);
            return retn;
        }
        /// <summary>
        /// Applies global water surface elevations from faces to FacePoints.
        /// </summary>
        /// <param name="nIdx">The <see cref="FacePoint"/> index to use.</param>
        /// <param name="outNodeWSEL_LOCAL">The local WSEL value to place each value at.</param>
        /// <param name="globalFaceWSEL">Global WSEL from faces.</param>
        public void WSEL_Global(int nIdx, Span<FaceValues> globalFaceWSEL, Span<float> outNodeWSEL_LOCAL)
        {
            FacePoint facePt = _hmc.Mesh.FacePoints[nIdx];//Length of [2, 8]
            bool shouldSkip = true;
            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                // Every output starts as InvalidValue, which the loop below also uses as the
                // not-yet-filled marker.
                outNodeWSEL_LOCAL[i] = (float)FaceValues.InvalidValue;
                int gF = facePt.Faces[i];
                if (globalFaceWSEL[gF].ValueA != (float)FaceValues.InvalidValue) { shouldSkip = false; }
                if (globalFaceWSEL[gF].ValueB != (float)FaceValues.InvalidValue) { shouldSkip = false; }
            }
            // All faces invalid on both sides: every output stays InvalidValue.
            if (shouldSkip) { return; }

            PlanarRegression planX = new(facePt.Point);

            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                if (outNodeWSEL_LOCAL[i] != (float)FaceValues.InvalidValue) { continue; }

                planX.Clear();

                int cFIdx = i;
                do { cFIdx = facePt.CCWFaceByLocalIndex(cFIdx); }
                while (globalFaceWSEL[facePt.Faces[cFIdx]].IsHydraulicallyConnected && cFIdx != i);

                int lFIdx = i;
                if (lFIdx != cFIdx) { while (globalFaceWSEL[facePt.Faces[lFIdx]].IsHydraulicallyConnected) { lFIdx = facePt.CWFaceByLocalIndex(lFIdx); } }

                double globalFaceWSEL_FaceA;
                int gFTi = lFIdx;
                do
                {
                    int globalFaceIdx = facePt.Faces[gFTi];
                    // Within the arc, the side whose fpA is this node is read. For the closing
                    // face below, the opposite side is read.
                    if(_hmc.Mesh.Faces[globalFaceIdx].fpA == nIdx) { globalFaceWSEL_FaceA = globalFaceWSEL[globalFaceIdx].ValueA; }
                    else { globalFaceWSEL_FaceA = globalFaceWSEL[globalFaceIdx].ValueB; }
                    if (globalFaceWSEL_FaceA != (float)FaceValues.InvalidValue)
                    {
                        Point midPoint = Mesh.FaceSegment(globalFaceIdx).Midpoint();
                        planX.Add(midPoint, globalFaceWSEL_FaceA);
                    }
                    // Every face in the arc first gets its raw side value, which remains if no
                    // valid sample is found.
                    outNodeWSEL_LOCAL[gFTi] = (float)globalFaceWSEL_FaceA;
                    gFTi = facePt.CCWFaceByLocalIndex(gFTi);
                } while(gFTi != cFIdx);

                int rFIdx = facePt.Faces[cFIdx];
                // The closing face adds a sample only when it is not connected. A connected
                // closing face means the arc is a full ring whose faces were all sampled above.
                if (!globalFaceWSEL[rFIdx].IsHydraulicallyConnected)
                {
                    if (_hmc.Mesh.Faces[rFIdx].fpA == nIdx) { globalFaceWSEL_FaceA = globalFaceWSEL[rFIdx].ValueB; }
                    else { globalFaceWSEL_FaceA = globalFaceWSEL[rFIdx].ValueA; }
                    if (globalFaceWSEL_FaceA != (float)FaceValues.InvalidValue)
                    {
                        Point midPoint = _hmc.Mesh.FaceSegment(rFIdx).Midpoint();
                        planX.Add(midPoint, globalFaceWSEL_FaceA);
                    }
                }

                if(planX.Count > 0)
                {
                    // One planar fit is evaluated at the node, and every face of the arc gets that
                    // same value.
                    float wsel = (float)planX.SolveZ();
                    gFTi = lFIdx;
                    do
                    {
                        outNodeWSEL_LOCAL[gFTi] = wsel;
                        gFTi = facePt.CCWFaceByLocalIndex(gFTi);
                    } while (gFTi != cFIdx);
                }
                // An arc that closes on its own start covered the whole ring, so no faces remain.
                if(lFIdx == cFIdx) { break; }

            }
        }
        /// <summary>Applies local water surface elevations from faces to FacePoints.</summary>
        /// <param name="nIdx">Index of the node to calculate.</param>
        /// <param name="localFaceWSEL">Local WSEL from faces.</param>
        /// <param name="outNodeWSEL">The resultant LOCAL values from faces at the <see cref="FacePoint"/>.</param>
        public void WSEL_Local(int nIdx, Span<FaceValues> localFaceWSEL, Span<float> outNodeWSEL)
        {
            FacePoint facePt = _hmc.Mesh.FacePoints[nIdx];//Length of [2, 8]
            bool shouldSkip = true;
            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                outNodeWSEL[i] = (float)FaceValues.InvalidValue;
                // localFaceWSEL is indexed by position around the node, not by global face index.
                if (localFaceWSEL[i].ValueA != (float)FaceValues.InvalidValue) { shouldSkip = false; }
                if (localFaceWSEL[i].ValueB != (float)FaceValues.InvalidValue) { shouldSkip = false; }
            }
            if (shouldSkip) { return; }

            PlanarRegression planX = new(facePt.Point);

            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                if (outNodeWSEL[i] != (float)FaceValues.InvalidValue) { continue; }

                planX.Clear();

                int cFIdx = i;
                do { cFIdx = facePt.CCWFaceByLocalIndex(cFIdx); }
                while (localFaceWSEL[cFIdx].IsHydraulicallyConnected && cFIdx != i);

                int lFIdx = i;
                if (lFIdx != cFIdx) { while (localFaceWSEL[lFIdx].IsHydraulicallyConnected) { lFIdx = facePt.CWFaceByLocalIndex(lFIdx); } }

                double localWSFaceAltA, localWSFaceAlt;
                int gFTi = lFIdx;
                do
                {
                    int globalFaceIdx = facePt.Faces[gFTi];
                    if (_hmc.Mesh.Faces[globalFaceIdx].fpA == nIdx) { localWSFaceAltA = localFaceWSEL[gFTi].ValueA; }
                    else { localWSFaceAltA = localFaceWSEL[gFTi].ValueB; }
                    if (localWSFaceAltA != (float)FaceValues.InvalidValue)
                    {
                        Point midPoint = Mesh.FaceSegment(globalFaceIdx).Midpoint();
                        planX.Add(midPoint, localWSFaceAltA);
                    }
                    outNodeWSEL[gFTi] = (float)localWSFaceAltA;
                    gFTi = facePt.CCWFaceByLocalIndex(gFTi);
                } while (gFTi != cFIdx);

                int rFIdx = facePt.Faces[cFIdx];
                if (!localFaceWSEL[cFIdx].IsHydraulicallyConnected)
                {
                    if (_hmc.Mesh.Faces[rFIdx].fpA == nIdx) { localWSFaceAlt = localFaceWSEL[cFIdx].ValueB; }
                    else { localWSFaceAlt = localFaceWSEL[cFIdx].ValueA; }
                    if (localWSFaceAlt != (float)FaceValues.InvalidValue)
                    {
                        Point midPoint = _hmc.Mesh.FaceSegment(rFIdx).Midpoint();
                        planX.Add(midPoint, localWSFaceAlt);
                    }
                }

                if (planX.Count > 0)
                {
                    float wsel = (float)planX.SolveZ();
                    gFTi = lFIdx;
                    do
                    {
                        outNodeWSEL[gFTi] = wsel;
                        gFTi = facePt.CCWFaceByLocalIndex(gFTi);
                    } while (gFTi != cFIdx);
                }
                if (lFIdx == cFIdx) { break; }

            }
        }
        /// <summary>Computes the facepoint velocities of every node from the true face velocities.</summary>
        /// <exception cref="ArgumentException"></exception>
        public void Vector_FromFaces(Span<(Vector A, Vector B)> faceTrueVels, Span<FaceValues> faceWSEL, Span<FacePointVels> nodeVelocities)
        {
            if(nodeVelocities.Length != _hmc.FacePointCount)
            {
                throw new ArgumentException("nodeVelocities");
            }
            for(int i = 0; i < _hmc.FacePointCount; i++)
            {
                nodeVelocities[i] = Vector_FaceTrueVectorWeightedAverage(i, faceTrueVels, faceWSEL);
            }
        }
        /// <summary>Computes the inverse-length weighted facepoint velocities for each hydraulically connected arc.</summary>
        /// <param name="nIdx">The node index.</param>
        /// <param name="faceTrueVelocities">True velocities on both sides of every face.</param>
        /// <param name="faceWSEL">Face water surface elevations.</param>
        public FacePointVels Vector_FaceTrueVectorWeightedAverage(int nIdx, Span<(Vector A, Vector B)> faceTrueVelocities, Span<FaceValues> faceWSEL)
        {
            FacePoint fp = Mesh.FacePoints[nIdx];
            Vector[] fnUVs = new Vector[fp.Faces.Count];
            //Check if they should be skipped. If so, just assume that the velocities are the same.
            bool shouldSkip = true;
            for (int i = 0; i < fp.Faces.Count; i++)
            {
                int gfIdx = fp.Faces[i];
                if (faceWSEL[gfIdx].ValueA != (float)FaceValues.InvalidValue) { shouldSkip = false; break; }
                if (faceWSEL[gfIdx].ValueB != (float)FaceValues.InvalidValue) { shouldSkip = false; break; }
            }
            if (shouldSkip) 
            {
                //'Null-op', just equal stuff. Shouldn't be used.
                return new FacePointVels(fnUVs);
            }
            // Each local face gets the velocity of its arc, so faces in one arc get equal values.
            for (int startLocIdx = 0; startLocIdx < fp.Faces.Count; startLocIdx++)
            {
                GetHydraulicallyConnectedArc(nIdx, startLocIdx, faceWSEL, out int startLocIdxA, out int endLocIdx);
                int i = startLocIdxA;
                double numer_x = 0;
                double numer_y = 0;
                double denom = 0;
                do
                {
                    int localF = fp.Faces[i];
                    var tVel = faceTrueVelocities[localF];
                    // Inverse-length weights favour short faces. Lengths 2 and 4 with x velocities
                    // 1 and 4 give (1 × 0.5 + 4 × 0.25) / 0.75 = 2.
                    var invLength = (float)_hmc.FaceInvLengths[localF];
                    if (i == startLocIdxA)
                    {
                        if(Mesh.Faces[fp.Faces[i]].fpA == nIdx) 
                        {
                            numer_x += tVel.A.X * invLength;
                            numer_y += tVel.A.Y * invLength;
                        }
                        else
                        {
                            numer_x += tVel.B.X * invLength;
                            numer_y += tVel.B.Y * invLength;
                        }
                    }
                    else
                    {
                        numer_x += tVel.A.X * invLength;
                        numer_y += tVel.A.Y * invLength;
                    }
                    denom += invLength;
                    i = fp.CCWFaceByLocalIndex(i);
                } while (i != endLocIdx);

                int endGlobalIdx = fp.Faces[endLocIdx];
                if(!faceWSEL[endGlobalIdx].IsHydraulicallyConnected)
                {
                    var tVel = faceTrueVelocities[endGlobalIdx];
                    var invLength = (float)_hmc.FaceInvLengths[endGlobalIdx];
                    if (Mesh.Faces[endGlobalIdx].fpA == nIdx)
                    {
                        numer_x += tVel.B.X * invLength;
                        numer_y += tVel.B.Y * invLength;
                    }
                    else
                    {
                        numer_x += tVel.A.X * invLength;
                        numer_y += tVel.A.Y * invLength;
                    }
                    denom += invLength;
                }

                fnUVs[startLocIdx] = new(numer_x / denom, numer_y / denom);
            }
            return new FacePointVels(fnUVs);
        }
        /// <summary>Averages face vectors onto every node.</summary>
        /// <param name="faceVectors">Face vectors ordered by face index.</param>
        public Vector[] Vector_FromFaces_SpatialAverage(Span<Vector> faceVectors)
        {
            Vector[] retn = new Vector[_hmc.NodeCount];
            Vector_FromFaces_SpatialAverage(faceVectors, retn);
            return retn;
        }
        /// <summary>Averages face vectors onto every node.</summary>
        /// <exception cref="ArgumentException"></exception>
        private void Vector_FromFaces_SpatialAverage(Span<Vector> faceVectors, Span<Vector> outFpVals)
        {
            if (outFpVals.Length != _hmc.NodeCount)
            {
                throw new ArgumentException("outFpVals wrong size.");
            }
            for (int i = 0; i < _hmc.Mesh.NodeCount; i++)
            {
                outFpVals[i] = Vector_FromFaces_SpatialAverage(i, faceVectors);
            }
        }
        /// <summary>Averages the vectors of the faces around a single node.</summary>
        public Vector Vector_FromFaces_SpatialAverage(int nIdx, Span<Vector> faceVectors)
        {
            FacePoint fp = Mesh.FacePoints[nIdx];
            int fCount = fp.Faces.Count;
            double valX = 0; double valY = 0;
            for (int i = 0; i < fCount; i++)
            {
                int faceIdx = fp.Faces[i];
                valX += faceVectors[faceIdx].X;
                valY += faceVectors[faceIdx].Y;
            }
            return new(valX / fCount, valY / fCount);
        }

        private void VelocityCoefficients_Weighted()
        {
            var velCoef = new FaceVelocityCoef[Mesh.FacePointCount];

            var mesh = _hmc.Mesh;
            var fn = _hmc.FaceNormal;
            var finvl = _hmc.FaceInvLengths;
            Utility.Parallel.SmartFor(Mesh.FacePointCount, (start, finish) =>
            {
                for (int i = start; i <= finish; i++)
                {
                    foreach (int fIdx in mesh.FacePoints[i].Faces)
                        velCoef[i].AddWeightedFaceNormal(fn[fIdx], (float)finvl[fIdx]);
                    velCoef[i].Complete();
                }
            }, 4000);
        }
        
        /// <summary>
        /// Computes the inverse-length weighted least-squares facepoint velocity for each hydraulically connected arc.
        /// </summary>
        public void Velocity_FacePerpLeastSquares_Weighted(int nIdx, Span<float> perpendicularFaceVelocities_GLOBAL, Span<FaceValues> faceWSEL_GLOBAL, Span<Vector> facePointVelocity)
        {
            FacePoint fp = Mesh.FacePoints[nIdx];
            bool shouldSkip = true;
            for (int i = 0; i < fp.Faces.Count; i++)
            {
                int gfIdx = fp.Faces[i];
                if (faceWSEL_GLOBAL[gfIdx].ValueA != (float)FaceValues.InvalidValue) { shouldSkip = false; break; }
                if (faceWSEL_GLOBAL[gfIdx].ValueB != (float)FaceValues.InvalidValue) { shouldSkip = false; break; }
            }
            if (shouldSkip)
            {
                // When every face is invalid, the whole span is zeroed, not just the first
                // fp.Faces.Count entries.
                facePointVelocity.Fill(Vector.Zero);
                return;
            }
            for (int locFIdx = 0; locFIdx < fp.Faces.Count; locFIdx++)
            {
                FaceVelocityCoef avgCoef;
                avgCoef = default;

                double sumX = 0, sumY = 0;

                GetHydraulicallyConnectedArc(nIdx, locFIdx, faceWSEL_GLOBAL, out int startLocIdx, out int endLocIdx);
                int i = startLocIdx;
                do
                {
                    int gFIdx = fp.Faces[i];
                    Vector nVec = _hmc.FaceNormal[gFIdx];
                    float perpVelocity = perpendicularFaceVelocities_GLOBAL[gFIdx];
                    sumX += nVec.X * perpVelocity * _hmc.FaceInvLengths[gFIdx];
                    sumY += nVec.Y * perpVelocity * _hmc.FaceInvLengths[gFIdx];
                    avgCoef.AddWeightedFaceNormal(nVec, (float)_hmc.FaceInvLengths[gFIdx]);
                    i = fp.CCWFaceByLocalIndex(i);
                } while (i != endLocIdx);

                int endGlobalIdx = fp.Faces[endLocIdx];
                if(!faceWSEL_GLOBAL[endGlobalIdx].IsHydraulicallyConnected)
                {
                    Vector nVec = _hmc.FaceNormal[endGlobalIdx];
                    float perpVelocity = perpendicularFaceVelocities_GLOBAL[endGlobalIdx];
                    sumX += nVec.X * perpVelocity * _hmc.FaceInvLengths[endGlobalIdx];
                    sumY += nVec.Y * perpVelocity * _hmc.FaceInvLengths[endGlobalIdx];
                    avgCoef.AddWeightedFaceNormal(nVec, (float)_hmc.FaceInvLengths[endGlobalIdx]);
                }


                avgCoef.Complete(); //Must be done to prevent a NaN velocity value.

                double nvx = avgCoef.A22 * sumX - avgCoef.A12 * sumY;   //These are locally flipped
                double nvy = -avgCoef.A12 * sumX + avgCoef.A11 * sumY;  //on A22,A12,A11 sign

                // facePointVelocity is indexed by local face position around the node.
                facePointVelocity[locFIdx] = new(nvx, nvy);
            }

        }
        public Vector Velocity_FacePerpLeastSquares_Weighted_Local(int nIdx, Span<float> perpendicularFaceVelocities_LOCAL)
        {
            FacePoint fp = Mesh.FacePoints[nIdx];
            FaceVelocityCoef avgCoef;
            avgCoef = default;

            double sumX = 0, sumY = 0;

            for (int locFIdx = 0; locFIdx < fp.Faces.Count; locFIdx++)
            {
                int gFIdx = fp.Faces[locFIdx];
                Vector nVec = _hmc.FaceNormal[gFIdx];
                float perpVelocity = perpendicularFaceVelocities_LOCAL[locFIdx];
                sumX += nVec.X * perpVelocity * _hmc.FaceInvLengths[gFIdx];
                sumY += nVec.Y * perpVelocity * _hmc.FaceInvLengths[gFIdx];
                avgCoef.AddWeightedFaceNormal(nVec, (float)_hmc.FaceInvLengths[gFIdx]);
            }

            avgCoef.Complete(); //Must be done to prevent a NaN velocity value.

            return avgCoef.Compute(sumX, sumY);
        }
        /// <summary>
        /// Pickup the index of the first face and last face for the hydraulically connected
        /// arc that <paramref name="localFaceIdx"/> harvests.
        /// </summary>
        private void GetHydraulicallyConnectedArc(int fpIdx, int localFaceIdx, Span<FaceValues> faceWSs, out int startLocalFaceIdx, out int endLocalFaceIdx)
        {
            FacePoint fp = Mesh.FacePoints[fpIdx];
            endLocalFaceIdx = localFaceIdx;
            // Walks CCW from the given face to the first face that is not hydraulically connected,
            // or all the way round back to the given face.
            do { endLocalFaceIdx = fp.CCWFaceByLocalIndex(endLocalFaceIdx); }
            while (faceWSs[fp.Faces[endLocalFaceIdx]].IsHydraulicallyConnected && endLocalFaceIdx != localFaceIdx);

            startLocalFaceIdx = localFaceIdx;
            // Then walks CW back to the previous unconnected face. Around a node with local faces
            // 0 to 3, where 1 and 3 are not connected, starting at 0 gives end 1 and start 3, so
            // the arc runs 3, 0 and closes on 1. When every face is connected, start and end both
            // stay at the given face and the arc covers the whole ring.
            if (startLocalFaceIdx != endLocalFaceIdx) { while (faceWSs[fp.Faces[startLocalFaceIdx]].IsHydraulicallyConnected) { startLocalFaceIdx = fp.CWFaceByLocalIndex(startLocalFaceIdx); } }
        }
        /// <summary>
        /// Only computes on facepoints. It must go after faces.
        /// </summary>
        public float[] HydraulicDepth(Span<float> faceHydrDepths, Func<int, Point> getFaceLoc)
        {
            float[] retn = new float[_hmc.Mesh.NodeCount];
            HydraulicDepth(faceHydrDepths, getFaceLoc, retn);
            return retn;
        }
        /// <summary>Computes the hydraulic depth at every node.</summary>
        public void HydraulicDepth(Span<float> faceHydrDepths, Func<int, Point> getFaceLoc, Span<float> outNodeHydDepth)
        {
            // One regression is reused for every node; Clear resets it to each node's point.
            PlanarRegression pz = new();
            for (int i = 0; i < _hmc.NodeCount; i++)
            {
                outNodeHydDepth[i] = HydraulicDepth(i, faceHydrDepths, getFaceLoc, pz);
            }
        }
        /// <summary>Computes the hydraulic depth at a single node.</summary>
        public float HydraulicDepth(int nIdx, Span<float> faceHydrDepths, Func<int, Point> getFaceLoc)
        {
            return HydraulicDepth(nIdx, faceHydrDepths, getFaceLoc, new());
        }
        private float HydraulicDepth(int nIdx, Span<float> faceHydrDepths, Func<int, Point> getFaceLoc, PlanarRegression pz)
        {
            FacePoint fp = _hmc.Mesh.FacePoints[nIdx];
            pz.Clear(fp.Point);
            for (int i = 0; i < fp.Faces.Count; i++)
            {
                int gFIdx = fp.Faces[i];
                float faceHydrDepth = faceHydrDepths[gFIdx];
                // Zero depths count as dry and are left out; a node with no nonzero face depth
                // gets 0.
                if (faceHydrDepth != 0)
                {
                    pz.Add(getFaceLoc(gFIdx), faceHydrDepth);
                }
            }
            if (pz.Count == 0) { return 0; }
            float res = (float)pz.SolveZ();
            return res;
        }

        /// <summary>
        /// Projects face DV values to the facepoint for each hydraulically connected arc using a planar regression.
        /// </summary>
        /// <param name="nIdx">The node index.</param>
        public float[] DV_FacePerpLeastSquares_Weighted(int nIdx, Span<float> faceDVs, Span<FaceValues> faceWSs, Func<int, Point> getFaceApplicationPoint)
        {
            FacePoint fp = Mesh.FacePoints[nIdx];
            float[] retn = new float[fp.Faces.Count];
            bool shouldSkip = true;

            for (int i = 0; i < fp.Faces.Count; i++)
            {
                int gfIdx = fp.Faces[i];
                if (faceWSs[gfIdx].ValueA != (float)FaceValues.InvalidValue) { shouldSkip = false; }
                if (faceWSs[gfIdx].ValueB != (float)FaceValues.InvalidValue) { shouldSkip = false; }
            }
            if (shouldSkip) { return retn; }

            PlanarRegression planX = new(fp.Point);

            for (int startLocIdx = 0; startLocIdx < fp.Faces.Count; startLocIdx++)
            {
                GetHydraulicallyConnectedArc(nIdx, startLocIdx, faceWSs, out int startLocIdxA, out int endLocIdx);

                int i = startLocIdxA;
                do
                {
                    int gFIdx = fp.Faces[i];
                    float dv = faceDVs[gFIdx];
                    planX.Add(getFaceApplicationPoint(gFIdx), dv);
                    i = fp.CCWFaceByLocalIndex(i);
                } while (i != endLocIdx);

                int endGlobalIdx = fp.Faces[endLocIdx];
                if(!faceWSs[endGlobalIdx].IsHydraulicallyConnected)
                {
                    Vector nVec = _hmc.FaceNormal[endGlobalIdx];
                    float dv = faceDVs[endGlobalIdx];
                    planX.Add(getFaceApplicationPoint(endGlobalIdx), dv);
                }

                retn[startLocIdx] = (float)planX.SolveZ();
            }
            return retn;
        }
    }
    #endregion
}
