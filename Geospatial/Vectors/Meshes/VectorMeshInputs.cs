/*
 * Holds per-face and per-facepoint velocity buffers for a mesh and fills them from
 * face-perpendicular values and face water surfaces. The constructor sizes every buffer from the
 * mesh. The caller supplies FacePerpendicularValues and a built WaterSurfaceInputs before calling
 * Build, which runs the face and facepoint computations concurrently through the mesh's
 * HydraulicMeshComputer. The Get methods then read those results back in a cell's face order, and
 * ComputeCellValue_FacePerpLeastSquares derives a cell velocity straight from the perpendicular
 * values.
 */
using System.Threading.Tasks;
using Utility;

namespace Geospatial.Vectors.Meshes;

public class VectorMeshInputs
{
    public Mesh Mesh { get; set; }
    public HydraulicMeshComputer HydraulicMesh => Mesh.MetadataCache;

    //a class to hold refences,buffers, etc that are necessary to compute the values on demand. it also holds a cache of WSEL values,
    //faces, and facepoints, which at this point is necesitated by several algorithms.

    public WaterSurfaceMeshInputs WaterSurfaceInputs { get; set; }
    public Memory<float> FacePerpendicularValues { get; set; }
    public Memory<(Vector A, Vector B)> FaceTrueVectors { get; set; }
    public Memory<FacePointVels> FacepointVectors { get; set; }

	public IDisposable Cleanup { get; set; }

	public VectorMeshInputs(Mesh mesh)
    {
        Mesh = mesh;
        FacePerpendicularValues = new float[mesh.FaceCount];
        FaceTrueVectors = new (Vector, Vector)[mesh.FaceCount];
        FacepointVectors = new FacePointVels[mesh.FacePointCount];
        // Two passes: the first totals the faces around every facepoint, and the second carves one
        // shared Vector array into consecutive slices, one per facepoint, sized by its face count.
        // For example, facepoints with 3, 4 and 3 faces give a 10-element array sliced as [0,3),
        // [3,7) and [7,10).
        int totalFaces = 0;
        for (int i = 0; i < mesh.FacePointCount; i++)
        {
            int fCount = mesh.FacePoints[i].Faces.Count;
            totalFaces += fCount;
        }
        Memory<Vector> totalMem = new Vector[totalFaces];
        var fps = FacepointVectors.Span;
        totalFaces = 0;
        for (int i = 0; i < mesh.FacePointCount; i++)
        {
            int fCount = mesh.FacePoints[i].Faces.Count;
            fps[i] = new FacePointVels(totalMem.Slice(totalFaces, fCount));
            totalFaces += fCount;
        }
    }

    public void Build()
    {
        // The two tasks write disjoint buffers (FaceTrueVectors and the facepoint slices) and only
        // read the shared perpendicular and water-surface buffers, so they can run side by side.
        // Build waits on both before it returns.
        var tsk1 = Task.Run(() =>
        {
            Utility.Parallel.SmartFor(Mesh.FaceCount, (int start, int finish) =>
            {
                var wsBuff = WaterSurfaceInputs.FaceWaterSurfaces.Span;
                var perpValues = FacePerpendicularValues.Span;
                var faceVels = FaceTrueVectors.Span;
                // SmartFor hands out inclusive ranges, so the loop runs while i <= finish.
                for (var i = start; i <= finish; i++)
                {
                    faceVels[i] = HydraulicMesh.FaceComputes.Vector_CAveragedStencil(i, perpValues, wsBuff);
                }
            });
        });

        var tsk2 = Task.Run(() =>
        {
            Utility.Parallel.SmartFor(Mesh.FacePointCount, (int start, int finish) =>
            {
                var wsBuff = WaterSurfaceInputs.FaceWaterSurfaces.Span;
                var perpValues = FacePerpendicularValues.Span;
                var faceVels = FacepointVectors.Span;
                for (var i = start; i <= finish; i++)
                {
                    HydraulicMesh.NodeComputes.Velocity_FacePerpLeastSquares_Weighted(i, perpValues, wsBuff, faceVels[i].Velocity.Span);
                }
            });
        });

        tsk1.Wait();
        tsk2.Wait();
    }

    /// <summary>
    /// fpLocalValues needs at least one slot per cell face. Slot f receives the velocity that face
    /// f's previous facepoint (relative to cell c) holds for that face, located by the face's
    /// position in the facepoint's face list.
    /// </summary>
    public void GetLocalFacepointValues(int c, Span<Vector> fpLocalValues)
    {
        var cell = Mesh.Cells[c];
        var cellFaces = cell.Faces.Span;
        int count = cellFaces.Length;
        var facepoints = FacepointVectors.Span;
        for (int f = 0; f < count; f++)
        {
            var i = f;
            int fIdx = cellFaces[f];
            int fp = Mesh.Faces[fIdx].GetFPPrev(c);
            int fpFaceOffset = Mesh.FacePoints[fp].Faces.IndexOf(fIdx);
            fpLocalValues[i] = facepoints[fp].Velocity.Span[fpFaceOffset];
        }
    }

    public void GetLocalFaceValues(int c, Span<Vector> faceValues)
    {
        var cell = Mesh.Cells[c];
        var cellFaces = cell.Faces.Span;
        int count = cellFaces.Length;
        var fVels = FaceTrueVectors.Span;
        for (int f = 0; f < count; f++)
        {
            var fIdx = cellFaces[f];
            // Each face stores two vectors: cellA reads A, and any cell that isn't cellA reads B.
            if (c == Mesh.Faces[fIdx].cellA)
            {
                faceValues[f] = fVels[fIdx].A;
            }
            else
            {
                faceValues[f] = fVels[fIdx].B;
            }
        }
    }

    //this one is fairly complex. We'll use a least-squares regression based off the inputs of the cell faces' perpendicular values.

    public Vector ComputeCellValue_FacePerpLeastSquares(int cIdx)
    {
        var coef = HydraulicMesh.CellComputes.VelocityCoef(cIdx);
        double sumX = 0.0d;
        double sumY = 0.0d;

        var fpValues = FacePerpendicularValues.Span;
        var cell = Mesh.Cells[cIdx];
        var cellFaces = cell.Faces.Span;

        for (int i = 0; i < cellFaces.Length; i++)
        {
            var fIdx = cellFaces[i];
            var normal = HydraulicMesh.FaceNormal[fIdx];
            var fpValue = fpValues[fIdx];
            sumX += normal.X * fpValue;
            sumY += normal.Y * fpValue;
        }
        // Applies the coefficients as the adjugate of the symmetric matrix [[A11, A12], [A12,
        // A22]], with no division by a determinant here. For example, A11 = A22 = 2, A12 = 0 and
        // sums (1, 3) give (2, 6).
        double vX = (coef.A22 * sumX) - (coef.A12 * sumY);
        double vY = (coef.A11 * sumY) - (coef.A12 * sumX);
        return new(vX, vY);
    }
}
