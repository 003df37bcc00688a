/*
 * Holds velocity buffers for a mesh: a vector pair per face, and for each facepoint one vector per
 * adjoining face. Build fills both from FacePerpendicularValues and
 * WaterSurfaceInputs.FaceWaterSurfaces, so those must be assigned and filled before it runs. The
 * GetLocal methods then reorder the stored global values into a cell's own face order.
 * ComputeCellValue_FacePerpLeastSquares instead derives a cell velocity directly from the
 * face-perpendicular values.
 */
using Geospatial.Vectors.Meshes;
using System;
using System.Threading.Tasks;
using Utility;

namespace Geospatial.Vectors.Rasterizers;

public class VectorMeshInputs
{
   public Mesh Mesh { get; set; }
   public Meshes.HydraulicMeshComputer HydraulicMesh => Mesh.MetadataCache;
   public WaterSurfaceMeshInputs WaterSurfaceInputs { get; set; }
   public IDisposable Cleanup { get; set; }
   /// <summary>Velocity component perpendicular to each face in the mesh.</summary>
   public Memory<float> FacePerpendicularValues { get; set; }
   public Memory<(Vector, Vector)> FaceTrueVectors { get; set; }
   public Memory<FacePointVels> FacepointVectors { get; set; }

   public VectorMeshInputs(Mesh mesh)
   {
      this.Mesh = mesh;
      FacePerpendicularValues = new float[mesh.FaceCount];
      FaceTrueVectors = new (Vector, Vector)[mesh.FaceCount];
      FacepointVectors = new FacePointVels[mesh.FacePointCount];
      // Two passes over the facepoints: the first totals their face counts so one shared Vector
      // array can be allocated, and the second gives each facepoint a slice of it. For facepoints
      // with 3, 4 and 2 faces, the buffer holds 9 vectors, sliced as [0,3), [3,7) and [7,9).
      int totalFacePointFaces = 0;
      for (int i = 0; i < mesh.FacePointCount; i++)
      {
         int count = mesh.FacePoints[i].Faces.Count;
         totalFacePointFaces += count;
      }
      Memory<Vector> fullBuffer = new Vector[totalFacePointFaces];
      Span<FacePointVels> spanFPs = FacepointVectors.Span;
      totalFacePointFaces = 0;
      for (int i = 0; i < mesh.FacePointCount; i++)
      {
         int count = mesh.FacePoints[i].Faces.Count;
         spanFPs[i] = new(fullBuffer.Slice(totalFacePointFaces, count));
         totalFacePointFaces += count;
      }
   }

   public void Build()
   {
      // Both tasks only read the perpendicular and water-surface inputs and write separate
      // outputs, so they can run at once. Build blocks on both before it returns.
      Task taskFaceVelocities = Task.Run(() =>
      {
         Utility.Parallel.SmartFor(Mesh.FaceCount, (start, finish) =>
         {
            Span<FaceValues> ws = WaterSurfaceInputs.FaceWaterSurfaces.Span;
            Span<float> perps = FacePerpendicularValues.Span;
            Span<(Vector, Vector)> faceVels = FaceTrueVectors.Span;
            for (int i = start; i <= finish; i++)
            {
               faceVels[i] = HydraulicMesh.FaceComputes.Vector_CAveragedStencil(i, perps, ws);
            }
         });
      });
      Task taskFPs = Task.Run(() =>
      {
         Utility.Parallel.SmartFor(Mesh.FacePointCount, (start, finish) =>
         {
            Span<FaceValues> ws = WaterSurfaceInputs.FaceWaterSurfaces.Span;
            Span<float> perps = FacePerpendicularValues.Span;
            Span<FacePointVels> fpVels = FacepointVectors.Span;
            for (int i = start; i <= finish; i++)
            {
               HydraulicMesh.NodeComputes.Velocity_FacePerpLeastSquares_Weighted(i, perps, ws, fpVels[i].Velocity.Span);
            }
         });
      });
      taskFaceVelocities.Wait();
      taskFPs.Wait();
   }

   public Vector[] GetLocalFacepointValues(int c)
   {
      Cell cell = Mesh.Cells[c];
      Vector[] fpVels = new Vector[cell.Faces.Length];
      GetLocalFacepointValues(c, fpVels);
      return fpVels;
   }
   /// <summary>
   /// For each face of cell c, in the cell's own order, GetFPPrev picks the facepoint before that
   /// face as seen from c. The face's position in that facepoint's face list then selects which
   /// slice entry to copy. fpLocalValues needs at least as many entries as the cell has faces.
   /// </summary>
   public void GetLocalFacepointValues(int c, Span<Vector> fpLocalValues)
   {
      Cell cell = Mesh.Cells[c];
      Span<int> faces = cell.Faces.Span;
      int len = faces.Length;
      Span<FacePointVels> globalFPVels = FacepointVectors.Span;
      for (int i = 0; i < len; i++)
      {
         int iLocal = i;
         int iGlobal = faces[i];
         int hEdge = Mesh.Faces[iGlobal].GetFPPrev(c);
         fpLocalValues[iLocal] = globalFPVels[hEdge].Velocity.Span[Mesh.FacePoints[hEdge].Faces.IndexOf(iGlobal)];
      }
   }

   public Vector[] GetLocalFaceValues(int c)
   {
      Cell cell = Mesh.Cells[c];
      Span<int> faces = cell.Faces.Span;
      Vector[] vels = new Vector[faces.Length];
      GetLocalFaceValues(c, vels);
      return vels;
   }
   /// <summary>
   /// Each face stores one vector per side: Item1 when c is the face's cellA, Item2 for any other
   /// cell.
   /// </summary>
   public void GetLocalFaceValues(int c, Span<Vector> faceValues)
   {
      Cell cell = Mesh.Cells[c];
      Span<int> faces = cell.Faces.Span;
      int len = faces.Length;
      Span<(Vector, Vector)> faceVels = FaceTrueVectors.Span;
      for (int i = 0; i < len; i++)
      {
         int iGlobal = faces[i];
         if (c == Mesh.Faces[iGlobal].cellA)
         {
            faceValues[i] = faceVels[iGlobal].Item1;
         }
         else
         {
            faceValues[i] = faceVels[iGlobal].Item2;
         }
      }
   }

   /// <summary>
   /// Sums each face normal scaled by its perpendicular velocity into (qx, qy), then multiplies
   /// that sum by the cell's coefficient matrix, arranged as [[A22, -A12], [-A12, A11]].
   /// </summary>
   public Vector ComputeCellValue_FacePerpLeastSquares(int c)
   {
      FaceVelocityCoef mpLocalCoef = HydraulicMesh.CellComputes.VelocityCoef(c);
      // Face perpendicular coefficients.
      double qy = 0, qx = 0;
      Span<float> faceVels = FacePerpendicularValues.Span;
      Cell cell = Mesh.Cells[c];
      Span<int> faces = cell.Faces.Span;
      for (int i = 0; i < faces.Length; i++)
      {
         int iGlobal = faces[i];
         Vector norm = HydraulicMesh.FaceNormal[iGlobal];
         double perpVel = faceVels[iGlobal];
         qx += norm.X * perpVel;
         qy += norm.Y * perpVel;
      }
      // Multiply the coefficient matrix by the sum vector.
      double vx = mpLocalCoef.A22 * qx - mpLocalCoef.A12 * qy;
      // With A11=2, A12=1, A22=3 and q=(1,1): vx = 3·1 − 1·1 = 2 and vy = −1·1 + 2·1 = 1.
      double vy = -mpLocalCoef.A12 * qx + mpLocalCoef.A11 * qy;
      return new(vx, vy);
   }
}
