using Geospatial.Vectors.Meshes;
using System;
using Utility;

namespace Geospatial.Vectors.Rasterizers;

/// <summary>
/// Derives face and face-point water surfaces from cell water surfaces. -9999 marks a missing value
/// throughout.
/// </summary>
public class WaterSurfaceMeshInputs
{
   public Mesh Mesh { get; set; }
   public MeshPropertyTables PropertyTables { get; set; }
   public Memory<float> CellWaterSurfaces { get; set; }
   public Memory<FaceValues> FaceWaterSurfaces { get; set; }
   public Memory<float>[] FacePointWaterSurfaces { get; set; }

   public WaterSurfaceMeshInputs(Mesh mesh, MeshPropertyTables props)
   {
      this.Mesh = mesh;
      PropertyTables = props;
      // Cell and face minimum elevations are needed by ComputeFaceWaterSurface, so their absence
      // is rejected up front.
      if (props == null || props.CellMinimumElevations == null || props.FaceMinimumElevations == null) { throw new ArgumentNullException("props or some necessary internal buffer."); }
      CellWaterSurfaces = new float[mesh.CellCount];
      FaceWaterSurfaces = new FaceValues[mesh.FaceCount];
      FacePointWaterSurfaces = new Memory<float>[mesh.FacePointCount];
      int totalFacePointFaces = 0;
      for (int i = 0; i < mesh.FacePointCount; i++)
      {
         FacePoint fp = mesh.FacePoints[i];
         totalFacePointFaces += fp.Faces.Count;
      }
      // One backing array is sliced per face point, one value per adjacent face, in the same
      // layout as the velocity buffers.
      float[] wsFacePointBacking = new float[totalFacePointFaces];
      totalFacePointFaces = 0;
      for (int i = 0; i < mesh.FacePointCount; i++)
      {
         int count = mesh.FacePoints[i].Faces.Count;
         FacePointWaterSurfaces[i] = wsFacePointBacking.AsMemory(totalFacePointFaces, count);
         totalFacePointFaces += count;
      }
   }

   /// <summary>
   /// CellWaterSurfaces must be set first. Face values have to be complete before the face-point
   /// pass reads them, which the sequential calls ensure.
   /// </summary>
   public void Build()
   {
      Utility.Parallel.SmartFor(Mesh.FaceCount, (start, finish) =>
      {
         Span<FaceValues> faces = FaceWaterSurfaces.Span;
         Span<float> cells = CellWaterSurfaces.Span;
         for (int i = start; i <= finish; i++)
         {
            faces[i] = ComputeFaceWaterSurface(i, cells);
         }
      }
      );
      Utility.Parallel.SmartFor(Mesh.FacePointCount, (start, finish) =>
      {
         ReadOnlySpan<FaceValues> faceWSs = FaceWaterSurfaces.Span;
         for (int i = start; i <= finish; i++)
         {
            ComputeFacePointWSs(i, faceWSs, FacePointWaterSurfaces[i].Span);
         }
      });
   }

   private FaceValues ComputeFaceWaterSurface(int f, Span<float> cellWs)
   {
      FaceValues values;
      Face face = Mesh.Faces[f];
      int cellA = face.cellA;
      int cellB = face.cellB;

      // A face with cellB == -1 has one side only; the missing side is no-data and not connected.
      if (cellB == -1)
      {
         values.ValueA = cellWs[face.cellA];
         values.ValueB = -9999f;
         values.HydraulicConnection = HydraulicConnection.None;
         return values;
      }

      float s1 = cellWs[cellA];
      float s2 = cellWs[cellB];
      float cmin1 = PropertyTables.CellMinimumElevations[cellA];
      float cmin2 = PropertyTables.CellMinimumElevations[cellB];
      float fmin = PropertyTables.FaceMinimumElevations[f];
      // A cell counts as dry unless its water surface is more than 0.001 above its minimum
      // elevation.
      bool aDry = s1 <= cmin1 + 0.001;
      bool bDry = s2 <= cmin2 + 0.001;
      // Dry cells, perimeter faces and virtual cells report no-data or their own level on each
      // side, with no connection.
      if (aDry || bDry || Mesh.FaceIsPerimeter(f))
      {
         // Dry connection.
         if (aDry || Mesh.CellIsVirtual(cellA))
         {
            values.ValueA = -9999f;
         }
         else
         {
            values.ValueA = s1;
         }
         if (bDry || Mesh.CellIsVirtual(cellB))
         {
            values.ValueB = -9999f;
         }
         else
         {
            values.ValueB = s2;
         }
         values.HydraulicConnection = HydraulicConnection.None;
      }
      else if (s1 <= fmin && s2 <= fmin)
      {
         // Dry barrier connection.
         values.ValueA = s1;
         values.ValueB = s2;
         values.HydraulicConnection = HydraulicConnection.None;
      }
      else
      {
         // Wet Connection.
         float maxWSEL;
         int highCell;
         Boolean lowCell2Violated = s1 > s2;
         float minZFace;
         float lower;
         if (lowCell2Violated)
         {
            // Cell1 is higher
            highCell = cellA;
            maxWSEL = s1;
            lower = s2;
            minZFace = cmin1;
         }
         else
         {
            // Cell2 is higher
            highCell = cellB;
            maxWSEL = s2;
            lower = s1;
            minZFace = cmin2;
         }

         // The sign of this difference shows which cell bottom is higher, and is compared with the
         // sign of the water-surface difference on the next line.
         float bankZDiff = cmin2 - cmin1;  //   Searching for The lower of the two numbers  ////blfEl2 - blfEl1 is negative when Cell2 is higher and positive when Cell1 is higher
                                            //   Calculate elevation for computing velocities just through small gap.
         Boolean bankSubmerged = (s2 - s1) * bankZDiff <= 0; // Its is boolean whether the top of bank is submerged or not
         bankZDiff = Math.Abs(bankZDiff);
         float elevDiff = maxWSEL - minZFace;  //WselMax - blfEl1   ///////The difference between Max WSEL and ZELEV face
         float wsMax1 = Math.Max(fmin, lower);
         float dep2 = wsMax1 - minZFace;  // This is greater than equal to zero. The Maximum WlLevel is greater than equal to the zelev face.
         float elevDifOrg = maxWSEL - fmin;  //WselMax - blfzElev

         // Only the flag is used; the capped average it returns is discarded and newZ is the
         // higher water surface.
         AvgWaterSurfaceWithCritCheck(s1, s2, maxWSEL, fmin, out bool critCapUsed);
         float newZ = maxWSEL;

         // Overtopping needs the critical cap and the high side's depth above its cell minimum to
         // be more than twice its depth above the face minimum.
         bool overtopping = critCapUsed && ((double)elevDiff / elevDifOrg) > 2;
         if (overtopping || bankSubmerged)
         {
            // Treat segment as an overtopping connection.
            if (overtopping)
            {
               if (highCell == cellA)
               {
                  values.ValueA = newZ;
                  values.ValueB = s2;
               }
               else
               {
                  values.ValueA = s1;
                  values.ValueB = newZ;
               }
               values.HydraulicConnection = HydraulicConnection.Levee;
            }
            else
            {
               values.ValueA = newZ;
               values.ValueB = newZ;
               values.HydraulicConnection = HydraulicConnection.Backfill;
            }
         }
         else
         {
            // Treat segment as a hydraulic connection.
            if (elevDiff >= 2 * bankZDiff)
            {
               // Adjust WS downhill due to a deep segment.
               // The sides are important during overtopping and some of the deep connection equations are causing numerical issues and difficulties.  A new set of equations will resolve this issue.
               float sumWS = (s1 + s2) / 2;
               values.ValueA = sumWS;
               values.ValueB = sumWS;
               values.HydraulicConnection = HydraulicConnection.DownhillDeep;
            }
            else
            {
               // Adjust WS downhill due to a shallow segment.
               float newWS = wsMax1 + ((elevDiff * elevDiff) - (dep2 * dep2)) / (2 * bankZDiff);
               if (elevDiff > bankZDiff)
               {
                  // Weighted average for computing velocities just before full wetting of floodplain.
                  newWS = (((2 * bankZDiff - elevDiff) * newWS) + ((elevDiff - bankZDiff) * newZ)) / bankZDiff;
                  values.HydraulicConnection = HydraulicConnection.DownhillIntermediate;
               }
               else
               {
                  //   Calculate water surface elevation from channel flow equations -(with velocity head)
                  values.HydraulicConnection = HydraulicConnection.DownhillShallow;
               }
               values.ValueA = newWS;
               values.ValueB = newWS;
            }
         }
      }
      return values;
   }
   private void ComputeFacePointWSs(int fp, ReadOnlySpan<FaceValues> faceWSs, Span<float> facePointWS)
   {
      FacePoint facePoint = Mesh.FacePoints[fp];
      bool allWsAreInvalid = true;
      for (int i = 0; i < facePoint.Faces.Count; i++)
      {
         // Every slot starts as no-data; a slot that is still no-data later marks a face not yet
         // handled.
         facePointWS[i] = -9999;
         int f = facePoint.Faces[i];
         if (faceWSs[f].ValueA != -9999)
         {
            allWsAreInvalid = false;
         }
         if (faceWSs[f].ValueB != -9999)
         {
            allWsAreInvalid = false;
         }
      }
      if (allWsAreInvalid)
      {
         // No regression needed if all input values are invalid.
         return;
      }

      PlanarRegression reg = new(facePoint.Point);
      for (int i = 0; i < facePoint.Faces.Count; i++)
      {
         // Compute planar regression from each side of a wet region with only two unique Non-null WS values.
         if (facePointWS[i] != -9999f)
         {
            // May have already been computed by a neighboring face.
            continue;
         }
         reg.Clear();
         int iPrev = i;
         // Walks counter-clockwise past connected faces to the face that closes the wet region; it
         // stops back at i if every face is connected.
         do
         {
            iPrev = facePoint.CCWFaceByLocalIndex(iPrev);
         }
         while (faceWSs[facePoint.Faces[iPrev]].IsHydraulicallyConnected && iPrev != i);
         // We now know the start of a wet region.
         int iPrevStart = i;
         // Is the dry bounding or on the line?
         if (iPrevStart != iPrev)
         {
            // Using i, find the start of a "dry region"
            while (faceWSs[facePoint.Faces[iPrevStart]].IsHydraulicallyConnected) iPrevStart = facePoint.CWFaceByLocalIndex(iPrevStart);
         }
         // We now have an interval of dry faces on each side of the wet region. 
         double val;
         // Iterate over each hydraulically connected face, adding its value to the least squares computation.
         int iC = iPrevStart;
         do
         {
            int f = facePoint.Faces[iC];
            // Reads the side of the face that matches this face point's end of the face.
            if (Mesh.Faces[f].fpA == fp)
            {
               val = faceWSs[f].ValueA;
            }
            else
            {
               val = faceWSs[f].ValueB;
            }
            if (val != -9999)
            {
               Point p = Mesh.FaceSegment(f).Midpoint();
               reg.Add(p, val);
            }
            facePointWS[iC] = (float)val;
            iC = facePoint.CCWFaceByLocalIndex(iC);
         }
         while (iC != iPrev);

         // Add value from first dry face to non-connected value.
         int f2 = facePoint.Faces[iPrev];
         // The closing dry face adds its opposite side's value, so the plane spans both sides of
         // the barrier.
         if (!faceWSs[f2].IsHydraulicallyConnected)
         {
            if (Mesh.Faces[f2].fpA == fp)
            {
               val = faceWSs[f2].ValueB;
            }
            else
            {
               val = faceWSs[f2].ValueA;
            }
            if (val != -9999)
            {
               Point p = Mesh.FaceSegment(f2).Midpoint();
               reg.Add(p, val);
            }
         }

         // Note:  beware values could momentarily be NODATA.  We should not store these in the surface file.  
         // Instead one of the neighbor values should be copied, or a null adaptor should be used.
         if (reg.Count > 0)
         {
            // Every face in the region gets the same plane value at the face point.
            float zComputed = (float)reg.SolveZ();
            iC = iPrevStart;
            do
            {
               facePointWS[iC] = zComputed;
               iC = facePoint.CCWFaceByLocalIndex(iC);
            }
            while (iC != iPrev);
         }

         // With no separate dry bound, the whole ring was one region and is now done.
         if (iPrevStart == iPrev)
         {
            // Dry mesh, we have recorded both sides of the barrier, so proceed.
            break;

         }
      }
   }
   /// <summary>
   /// Returns the larger of the plain average of the two cell water surfaces and a level two thirds
   /// of the way from minZFace to maxWSEL. The flag is set when the two-thirds level wins, e.g.
   /// cells 10 and 4 with minZFace 4 give an average of 7 and a cap of 8, so the cap is used.
   /// </summary>
   private static float AvgWaterSurfaceWithCritCheck(float cellWSA, float cellWSB, float maxWSEL, float minZFace, out bool wasCritCapUsed)
   {
      //Try not allowing water surface average on face to be above crit depth.
      float secondFunc = cellWSA + cellWSB;
      secondFunc /= 2;

      // For now, simplified to just a parabola with coefficient 2/3.
      float partOne = ((maxWSEL - minZFace) * 0.6666666666666666f) + minZFace;
      if (secondFunc > partOne)
      {
         wasCritCapUsed = false;
         return secondFunc;
      }

      wasCritCapUsed = true;
      return partOne;

   }
}
