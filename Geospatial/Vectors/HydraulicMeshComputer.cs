/*
 * Derives hydraulic quantities on a 2D mesh of cells, faces and facepoints. It computes face water
 * surfaces from the two adjacent cell surfaces, and velocity vectors at cells, faces and
 * facepoints from the scalar velocity normal to each face. It also computes bed shear from
 * velocity, Manning's n and hydraulic radius, and moves values between cells, faces and facepoints
 * with planar regressions. Inverse face lengths and unit face normals depend only on geometry, so
 * they are cached once in fields and read by every velocity fit; EnsureVelocityComputesReady, or a
 * sloping facepoint method that calls it itself, must run first. Around a facepoint, faces are
 * grouped into arcs of hydraulically connected faces walked counterclockwise, and each local face
 * gets a value fitted only from its own arc. Bulk methods run in parallel over every item or over
 * a given index list, each index writing its own output slot, and a dry side is marked with -9999.
 */
using Geospatial;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Geospatial.Vectors
{
    public class HydraulicMeshComputer
    {
        #region Fields

        #region Constants
        /// <summary>
        /// Multiplier for both shear methods when SharedData.Units is SI; the USCustomary branch of
        /// those methods uses its own literal instead.
        /// </summary>
        const double siGamma = 9810d;
        const double uscGamma = 62.4;
        #endregion

        #region FaceVelocityData
        /// <summary>
        /// Reciprocal of each face's polyline length, indexed by global face index.
        /// EnsureFaceInvLengths fills it once, and the facepoint fits use it as weights. Because
        /// the field is public, assigning null is what makes the next Ensure call rebuild it.
        /// </summary>
        public float[] FaceInvLengths;
        /// <summary>
        /// Unit normal per global face index, built once by EnsureFaceNormals. Every velocity fit
        /// reads it through FaceNormal, so it must be filled before those methods run.
        /// </summary>
        Vector[] _faceNormal;
        #endregion

        /// <summary>
        /// Single source of geometry and topology for every compute; apart from the two face
        /// caches, the instance holds no other state.
        /// </summary>
        private readonly Mesh _mesh;
        #endregion

        public Mesh Mesh { get { return _mesh; } }
        /// <summary>
        /// These pass-throughs read the mesh on every access, so replaced mesh lists are seen at
        /// once, while the cached normals and inverse lengths are not rebuilt.
        /// </summary>
        List<Face> Faces { get { return this.Mesh.Faces; } }
        List<FacePoint> FacePoints { get { return this.Mesh.FacePoints; } }
        Cell[] Cells { get { return this.Mesh.Cells; } }
        public int CellCount { get { return this.Mesh.CellCount; } }
        public int FaceCount { get { return this.Mesh.FaceCount; } }
        public int FacePointCount { get { return this.Mesh.FacePointCount; } }

        #region Constructor
        /// <summary>
        /// Only stores the mesh; both face caches stay null until an Ensure method fills them.
        /// </summary>
        public HydraulicMeshComputer(Mesh mesh)
        {
            //currently don't have any initialization parameters
            _mesh = mesh;
        }
        #endregion

        #region FaceVelocityComputesAndTools
        /// <summary>
        /// Builds the inverse lengths only while the cache is null, so later mesh edits are not
        /// reflected until FaceInvLengths is reset. A zero-length face gives the float division
        /// 1f/0f, which is positive infinity rather than an exception.
        /// </summary>
        public void EnsureFaceInvLengths()
        {
            if (FaceInvLengths == null)
            {
                FaceInvLengths = new float[Mesh.Faces.Count];
                for (int i = 0; i < Mesh.Faces.Count; i++)
                {
                    // Length is measured along the whole face polyline, so a face made of segments
                    // 3 and 4 long gets the weight 1/7.
                    FaceInvLengths[i] = 1f / (float)Mesh.FacePolyline(i).ComputeLength();
                }
            }
        }

        /// <summary>
        /// Builds the unweighted normal matrix of a cell from the unit normals of all its faces.
        /// Complete has to run after the last AddFaceNormal, before callers read A11, A12 and A22.
        /// </summary>
        FaceVelocityCoef GetCellVelocityCoef(int cidx)
        { 
            FaceVelocityCoef coef = new FaceVelocityCoef();
            foreach (int f in Mesh.Cells[cidx].Faces)
            {
                coef.AddFaceNormal(FaceNormal(f));
            }
            coef.Complete();
            return coef;
        }

        #region Cell velocity methods
        /// <summary>
        /// This method should be called whenever a new scenario is loaded
        /// to ensure all the nesccessary index invariant parameters are
        /// computed.  Face area weights and face normals.
        /// </summary>
        public void EnsureVelocityComputesReady()
        {
            // Both caches are filled lazily and independently, so repeated calls cost only two
            // null checks.
            EnsureFaceVelocityParameters();
        }

        /// <summary>
        /// Face normals are used by face velocity computes.  We only need to compute thes oncey since they
        /// are invariant between cell volumes changes
        /// </summary>
        public void EnsureFaceNormals()
        {
            // The null guard computes normals once for the life of this instance; they depend only
            // on face geometry, not on water levels.
            if (_faceNormal == null)
            {
                _faceNormal = new Vector[Faces.Count - 1 + 1];
                for (int i = 0; i <= Faces.Count - 1; i++)
                {
                    // Direction comes from the face segment between its end points, so the normal
                    // is perpendicular to that straight chord even when the face polyline bends.
                    Vector normalizedNormalVec = this.Mesh.FaceSegment(i).PerpendicularUnitVector();
                    // Negating flips the perpendicular to the other side. Every velocity sign in
                    // this class rests on this orientation, so changing it reverses the sign of
                    // all projected velocities.
                    _faceNormal[i] = new Vector(-normalizedNormalVec.X, -normalizedNormalVec.Y);
                }
            }
        }
        public Vector FaceNormal(int f)
        {
            // There is no readiness check: before EnsureFaceNormals runs the array is null, and
            // this throws NullReferenceException.
            return _faceNormal[f];
        }

        /// <summary>
        /// Recovers a cell velocity vector from the scalar face-normal velocities by least squares,
        /// with the right-hand side summing each normal times its face velocity. Example: a square
        /// cell with normals ±x and ±y and face values 1, 0, -1, 0 from a uniform flow (1,0) gives
        /// a right-hand side of (2,0) and a normal matrix of diag(2,2), whose inverse returns
        /// (1,0).
        /// </summary>
        public Vector ComputeCellValue_FacePerpLeastSquares(int c, float[] perpendicularFaceVelocities)
        {
            var coef = GetCellVelocityCoef(c);

            //compute rhs summations
            double rhsx = 0.0;
            double rhsy = 0.0;
            // The velocity array is indexed by global face index here, unlike the _Local variant,
            // which takes values in the cell's own face order.
            foreach (var fidx in Mesh.Cells[c].Faces)
            {
                Vector faceVec = FaceNormal(fidx);
                double perpVel = perpendicularFaceVelocities[fidx];
                rhsx += faceVec.X * perpVel;
                rhsy += faceVec.Y * perpVel;
            }

            // Applies the adjugate pattern of the symmetric 2x2 matrix [[A11,A12],[A12,A22]]. No
            // determinant appears here, so any scaling to a true inverse must come from Complete.
            double x = +coef.A22 * rhsx - coef.A12 * rhsy;
            double y = -coef.A12 * rhsx + coef.A11 * rhsy;

            return new Vector(x, y);
        }

        /// <summary>
        /// Performs a least squares planar fit of the values given at faces, with x and y
        /// location taken from face midpoints.
        /// </summary>
        /// <param name="c"></param>
        /// <param name="faceValues"></param>
        /// <param name="FaceLocations"></param>
        /// <returns></returns>
        public float ComputeCellValue_FacePlanarZ(int c, float[] faceValues, Func<int, Point> FaceLocations)
        {
            // The regression is centred on the cell point, and SolveZ returns the fitted value
            // there. No face value is skipped, unlike GetCellValueFromFaces, which drops -9999
            // entries.
            Cell cell = Cells[c];
            PlanarRegression lstSquaresZ = new PlanarRegression(cell.Point);
            for (int i = 0; i < cell.Faces.Count; i++)
            {
                int externalFaceIdx = cell.Faces[i];
                float val = faceValues[externalFaceIdx];
                lstSquaresZ.Add(FaceLocations(externalFaceIdx), (double)val);
            }
            return (float)lstSquaresZ.SolveZ();
        }

        /// <summary>
        /// Same fit as ComputeCellValue_FacePerpLeastSquares, but localFaceVelocities[i] belongs to
        /// cell.Faces[i]. The array must therefore follow the cell's face order and be at least as
        /// long as its face list.
        /// </summary>
        public Vector ComputeCellValue_FacePerpLeastSquares_Local(int c, float[] localFaceVelocities)
        {
            var coef = GetCellVelocityCoef(c);
            Cell cell = Mesh.Cells[c];
            double rhsx = 0.0;
            double rhsy = 0.0;
            for (int i = 0; i <= cell.Faces.Count - 1; i++)
            {
                int fidx = cell.Faces[i];
                Vector faceVec = FaceNormal(fidx);
                double perpVel = localFaceVelocities[i];
                rhsx += faceVec.X * perpVel;
                rhsy += faceVec.Y * perpVel;
            }

            double x = coef.A22 * rhsx - coef.A12 * rhsy;
            double y = -coef.A12 * rhsx + coef.A11 * rhsy;

            return new Vector(x, y);
        }


        #endregion

        public Vector[] ComputeCellVelocityTimeSeries(int cIdx, Dictionary<int, float[]> faceVelocities)
        {
            //we'll square up the time steps;
            int timeCount = faceVelocities.ElementAt(0).Value.Length;
            // The step count comes from the first dictionary entry. Every face of the cell needs a
            // key whose array is at least that long, and an empty dictionary makes ElementAt(0)
            // throw.
            Vector[] values = new Vector[timeCount];

            // One coefficient matrix serves every time step because face normals do not change in
            // time; only the right-hand side is rebuilt per step.
            var coef = GetCellVelocityCoef(cIdx);

            //now evaulate the other coef set
            for (int t = 0; t < timeCount; t++)
            {
                double xcompRHS = 0.0;
                double ycompRHS = 0.0;
                foreach (int f in Mesh.Cells[cIdx].Faces)
                {
                    Vector faceVec = FaceNormal(f);
                    // The dictionary is keyed by global face index; a cell face missing from it
                    // raises KeyNotFoundException.
                    float val = faceVelocities[f][t];
                    xcompRHS += faceVec.X * val;
                    ycompRHS += faceVec.Y * val;
                }

                double vel_ux = (+coef.A22 * xcompRHS - coef.A12 * ycompRHS);
                double vel_uy = (-coef.A12 * xcompRHS + coef.A11 * ycompRHS);
                values[t] = new Vector(vel_ux, vel_uy);
            }
            return values;
        }

        /// <summary>
        /// Returns the largest absolute value found at the faces of the cell.
        /// </summary>
        /// <param name="c"></param>
        /// <param name="faceValues"></param>
        /// <returns></returns>
        public float ComputeCellValueFromFaces(int c, float[] faceValues)
        {
            // Starts at -9999, so a cell with no faces returns that marker. Absolute values are
            // never below zero, so the first face always replaces it; faces holding 2 and -5 give
            // 5.
            var interiorValue = -9999f;
            foreach (int fidx in Mesh.Cells[c].Faces)
            {
                interiorValue = Math.Max(interiorValue, Math.Abs(faceValues[fidx]));
            }
            return interiorValue;
        }

        /// <summary>
        /// Combines the function of computing Face Inv Lengths and Face normals
        /// for those faces without these valuess computed
        /// </summary>
        void EnsureFaceVelocityParameters()
        {
            // Order does not matter here because the two caches do not depend on each other.
            EnsureFaceInvLengths();
            EnsureFaceNormals();
        }

        /// <summary>
        /// Performs computation of sloping facepoint velocities to prepare for other computations
        /// </summary>
        void ComputeFacePointVelocityCoefficients_Weighted()
        {
            // One coefficient entry per facepoint, filled only by the chunk that owns that index,
            // so parallel writes never overlap. Weights are inverse face lengths, so
            // FaceInvLengths and the normals must already be built.
            FaceVelocityCoef[] facePointVelocityCoef = new FaceVelocityCoef[Mesh.FacePoints.Count];
            Utility.Parallel.SmartFor(Mesh.FacePoints.Count, (start, finish) =>
            {
                for (int fp = start; fp <= finish; fp++)
                {
                    foreach (var fIdx in Mesh.FacePoints[fp].Faces)
                    {
                        facePointVelocityCoef[fp].AddWeightedFaceNormal(FaceNormal(fIdx), FaceInvLengths[fIdx]);
                    }
                    facePointVelocityCoef[fp].Complete();
                }
            }, 4000);
        }

        /// <summary>
        /// Produces one velocity per local face of the facepoint, each fitted only from the
        /// connected arc that contains it. Every face normal is weighted by its inverse length, so
        /// short faces count more.
        /// </summary>
        FacePointVels ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(int fp, float[] perpendicularFaceVelocities, FaceValues[] faceWSs)
        {
            FacePoint fPt = Mesh.FacePoints[fp];
            Vector[] psVels = new Vector[fPt.Faces.Count - 1 + 1];

            // A face counts as wet if either side's surface differs from the -9999 marker, and one
            // wet face is enough to stop the scan.
            bool allSurfacesDry = true;
            for (int i = 0; i < fPt.Faces.Count; i++)
            {
                int fIdx = fPt.Faces[i];
                bool valID1 = faceWSs[fIdx].ValueA != -9999d;
                if (valID1)
                {
                    allSurfacesDry = false;
                    break;
                }
                bool valID2 = faceWSs[fIdx].ValueB != -9999d;
                if (valID2)
                {
                    allSurfacesDry = false;
                    break;
                }
            }
            if (allSurfacesDry)
            {
                // When every side of every face is dry, no fit is attempted and the array comes
                // back with its default entries.
                return new FacePointVels(psVels);
            }

            //we actually need to form this locally around every point now since we need
            //to sum over the contiguous faces
            for (int i = 0; i < fPt.Faces.Count; i++)
            {
                // Each local face gets a fresh matrix, because different arcs around the same
                // point can contain different faces.
                FaceVelocityCoef coefMat = new FaceVelocityCoef();

                //compute local sums
                double localXrhs = 0.0; double localYrhs = 0.0;

                //first accumulate all hydrauliclly connected faces
                GetHydraulicallyConnectedArc(fp, i, faceWSs, out int startIdx, out int endIdx);

                // The do-while visits the start face first and stops before endIdx. When all faces
                // are connected, start equals end and the loop goes once round the point.
                int k = startIdx;
                
                do
                {
                    //hydraulically connected, proceed counter clock-wise
                    int fIdx = fPt.Faces[k];

                    Vector locFaceVec = FaceNormal(fIdx);
                    float locPerpVel = perpendicularFaceVelocities[fIdx];

                    // The right-hand side and the matrix take the same inverse-length weight,
                    // which keeps this a weighted least-squares system.
                    localXrhs += locFaceVec.X * locPerpVel * FaceInvLengths[fIdx];
                    localYrhs += locFaceVec.Y * locPerpVel * FaceInvLengths[fIdx];
                    coefMat.AddWeightedFaceNormal(locFaceVec, FaceInvLengths[fIdx]);

                    k = fPt.CCWFaceByLocalIndex(k); //now proceed to the next face
                }
                while (k != endIdx);

                //now add in the last one
                int finalFIdx = fPt.Faces[endIdx];
                // The closing face bounds the arc without being connected, so it joins the fit.
                // When the closing face is connected, as in the all-connected case, it is not
                // added.
                if (!faceWSs[finalFIdx].IsHydraulicallyConnected)
                {
                    Vector finalVec = FaceNormal(finalFIdx);
                    float finalPerpVal = perpendicularFaceVelocities[finalFIdx];
                    localXrhs += finalVec.X * finalPerpVal * FaceInvLengths[finalFIdx];
                    localYrhs += finalVec.Y * finalPerpVal * FaceInvLengths[finalFIdx];
                    coefMat.AddWeightedFaceNormal(finalVec, FaceInvLengths[finalFIdx]);
                }

                coefMat.Complete();
                // Same adjugate pattern as the cell solve, applied here to the weighted arc
                // matrix.
                var fpVel = new Vector(coefMat.A22 * localXrhs - coefMat.A12 * localYrhs, -coefMat.A12 * localXrhs + coefMat.A11 * localYrhs);
                psVels[i] = fpVel;
            }

            return new FacePointVels(psVels);
        }


        /// <summary>
        /// Computes facepoint velocities by taking the average upwind and downwind face's velocities, or
        /// Using the averages true velcocities.
        /// NOTE: This method's purpose is now to fill holes in vertexes next to dry faces, so that we have
        /// some semblance of memory via time as an exception to non sensical velocities
        /// THEREFORE: we only process those points next to dry faces.  Others will use the old results
        /// WARNING: You should not externally call this method without accounting for this fact.
        /// </summary>
        public FacePointVels ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(int fp, Tuple<Vector, Vector>[] faceTrueVelocities, FaceValues[] faceWSs)
        {
            // Averages the two-sided face velocities along the arc with inverse-length weights,
            // giving sum(v*w)/sum(w). Example: faces of length 2 and 4 carrying (1,0) and (4,0)
            // have weights 0.5 and 0.25, so the average is 1.5/0.75, giving (2,0).
            FacePoint facePt = Mesh.FacePoints[fp];
            Vector[] fpVels = new Vector[facePt.Faces.Count];

            // Uses the same all-dry test as the least-squares version; an all-dry point returns
            // default entries.
            bool allSurfacesDry = true;
            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                int fIdx = facePt.Faces[i];
                bool valID1 = faceWSs[fIdx].ValueA != -9999d;
                if (valID1)
                {
                    allSurfacesDry = false;
                    break;
                }
                bool valID2 = faceWSs[fIdx].ValueB != -9999d;
                if (valID2)
                {
                    allSurfacesDry = false;
                    break;
                }
            }
            if (allSurfacesDry)
            {
                return new FacePointVels(fpVels);
            }

            for (int i = 0; i < facePt.Faces.Count; i++)
            {
                // Each local face recomputes its own arc, so local faces that share an arc repeat
                // the same sums and get the same average.
                GetHydraulicallyConnectedArc(fp, i, faceWSs, out int startIdx, out int endIdx);
                int k = startIdx;

                double totxv = 0.0; double totyv = 0.0;
                double totinvlen = 0.0f;

                do
                {
                    int fIdx = facePt.Faces[k];
                    Tuple<Vector, Vector> locFaceVec = faceTrueVelocities[fIdx];
                    double locInvLen = FaceInvLengths[fIdx];
                    // The opening face picks its tuple side by whether this point is the face's
                    // fpA end: Item1 if so, Item2 otherwise. Faces inside the arc always
                    // contribute Item1.
                    if (k == startIdx)
                    {
                        if (Mesh.Faces[facePt.Faces[k]].fpA == fp)
                        {
                            totxv += locFaceVec.Item1.X * locInvLen;
                            totyv += locFaceVec.Item1.Y * locInvLen;
                        }
                        else
                        {
                            totxv += locFaceVec.Item2.X * locInvLen;
                            totyv += locFaceVec.Item2.Y * locInvLen;
                        }
                    }
                    else
                    {
                        totxv += locFaceVec.Item1.X * locInvLen;
                        totyv += locFaceVec.Item1.Y * locInvLen;
                    }

                    totinvlen += locInvLen;
                    k = facePt.CCWFaceByLocalIndex(k); //now proceed to the next face
                }
                while (k != endIdx);

                //now add in the last one
                int finalFIdx = facePt.Faces[endIdx];
                if (!faceWSs[finalFIdx].IsHydraulicallyConnected)
                {
                    var finalFaceVelTuple = faceTrueVelocities[finalFIdx];
                    double finalInvLen = FaceInvLengths[finalFIdx];
                    // The closing face takes the opposite choice to the opening face: Item2 when
                    // this point is fpA, Item1 otherwise.
                    if (Mesh.Faces[finalFIdx].fpA == fp)
                    {
                        totxv += finalFaceVelTuple.Item2.X * finalInvLen;
                        totyv += finalFaceVelTuple.Item2.Y * finalInvLen;
                    }
                    else
                    {
                        totxv += finalFaceVelTuple.Item1.X * finalInvLen;
                        totyv += finalFaceVelTuple.Item1.Y * finalInvLen;
                    }
                    totinvlen += FaceInvLengths[finalFIdx];
                }

                // At least one face is always visited, so totinvlen is positive for faces of
                // positive length and the division is defined.
                fpVels[i] = new Vector(totxv / totinvlen, totyv / totinvlen);
            }

            return new FacePointVels(fpVels);
        }

        /// <summary>
        /// No dry check and no arc split here: all faces of the facepoint enter one weighted fit,
        /// with localFaceVelocities[i] belonging to fPt.Faces[i]. The solve is delegated to
        /// FaceVelocityCoef.Compute.
        /// </summary>
        public Vector ComputeFacePointVelocity_FacePerpLeastSquares_Weighted_Local(int fpIdx, float[] localFaceVelocities)
        {
            FacePoint fPt = Mesh.FacePoints[fpIdx];
            FaceVelocityCoef coefMat = new FaceVelocityCoef();

            //compute local sums
            double localXrhs = 0.0; double localYrhs = 0.0;

            for (int i = 0; i <= fPt.Faces.Count - 1; i++)
            {
                int fIdx = fPt.Faces[i];
                Vector faceVec = FaceNormal(fIdx);
                float perpVel = localFaceVelocities[i];
                localXrhs += faceVec.X * perpVel * FaceInvLengths[fIdx];
                localYrhs += faceVec.Y * perpVel * FaceInvLengths[fIdx];
                coefMat.AddWeightedFaceNormal(faceVec, FaceInvLengths[fIdx]);
            }
            coefMat.Complete();
            return coefMat.Compute(localXrhs, localYrhs);

        }

        /// <summary>
        /// Planar fit of face values around the point. One regression object is reused across arcs
        /// and cleared before each local face, so each fit uses only its own arc.
        /// </summary>
        public float[] ComputeFacePointDV_FacePerpLeastSquares_Weighted(int fp, float[] faceDVs, FaceValues[] faceWSs, Func<int, Point> getFaceApplicationPoint)
        {
            // Returns one fitted value per local face; an all-dry point returns zeros, the default
            // float entries.
            FacePoint fPt = Mesh.FacePoints[fp];
            float[] psDVs = new float[fPt.Faces.Count];

            bool allSurfacesDry = true;
            for (int i = 0; i < fPt.Faces.Count; i++)
            {
                int fIdx = fPt.Faces[i];
                bool valID1 = faceWSs[fIdx].ValueA != -9999d;
                if (valID1)
                {
                    allSurfacesDry = false;
                    break;
                }
                bool valID2 = faceWSs[fIdx].ValueB != -9999d;
                if (valID2)
                {
                    allSurfacesDry = false;
                    break;
                }
            }
            if (allSurfacesDry)
            {
                return psDVs;
            }

            // Centred on the facepoint, so SolveZ returns the fitted value at the point itself.
            PlanarRegression regression = new PlanarRegression(fPt.Point);

            for (int i = 0; i <= fPt.Faces.Count - 1; i++)
            {
                regression.Clear();
                GetHydraulicallyConnectedArc(fp, i, faceWSs, out int startIdx, out int endIdx);
                int k = startIdx;

                do
                {
                    //hydraulically connected, proceed counter clock-wise
                    int fIdx = fPt.Faces[k];
                    float perpVel = faceDVs[fIdx];
                    // Each face value is placed at the location getFaceApplicationPoint returns
                    // for that face, so the fit depends on what the caller supplies.
                    regression.Add(getFaceApplicationPoint(fIdx), perpVel);
                        
                    k = fPt.CCWFaceByLocalIndex(k); //now proceed to the next face
                }
                while (k != endIdx);

                int finalFIdx = fPt.Faces[endIdx];
                // The bounding unconnected face enters the fit the same way it does in the
                // velocity fits.
                if (!faceWSs[finalFIdx].IsHydraulicallyConnected)
                {
                    Vector faceVec = FaceNormal(finalFIdx);
                    float perpVel = faceDVs[finalFIdx];
                    regression.Add(getFaceApplicationPoint(finalFIdx), perpVel);
                }

                psDVs[i] = (float)regression.SolveZ();
            }
            return psDVs;
        }

        /// <summary>
        /// Finds the arc around a facepoint that contains local face localFaceIdx. The end is the
        /// first face counterclockwise that is not connected, or localFaceIdx itself after a full
        /// turn; the start walks clockwise from localFaceIdx while faces are connected. Example:
        /// with flags [F,T,F,T] and localFaceIdx 1, the end stops at 2 and the start steps back to
        /// 0. Callers then visit faces 0 and 1 and add closing face 2.
        /// </summary>
        private void GetHydraulicallyConnectedArc(int fpIdx, int localFaceIdx, FaceValues[] faceWSs, out int startLocalFaceIdx, out int endLocalFaceIdx)
        {
            var fp = Mesh.FacePoints[fpIdx];
            endLocalFaceIdx = localFaceIdx;
            do
            {
                endLocalFaceIdx = fp.CCWFaceByLocalIndex(endLocalFaceIdx);
            }
            while (endLocalFaceIdx != localFaceIdx && faceWSs[fp.Faces[endLocalFaceIdx]].IsHydraulicallyConnected);

            startLocalFaceIdx = localFaceIdx;
            // If the counterclockwise walk went all the way round, the start stays at
            // localFaceIdx. Skipping the clockwise walk in that case also prevents an endless loop
            // when every face is connected, since the loop below would never reach an unconnected
            // face.
            if (startLocalFaceIdx != endLocalFaceIdx)
            {
                while (faceWSs[fp.Faces[startLocalFaceIdx]].IsHydraulicallyConnected)
                {
                    startLocalFaceIdx = fp.CWFaceByLocalIndex(startLocalFaceIdx);
                }
            }
        }

        /// <summary>
        /// Always passes null, so the private overload allocates a new array. Facepoints outside
        /// uniqueFacePoints keep default entries.
        /// </summary>
        public FacePointVels[] ComputeSlopingFacepointVelocities_LeastSquares(float[] perpendicularFaceVelocities, FaceValues[] faceWSs, IList<int> uniqueFacePoints = null)
        {
            FacePointVels[] fpVelocities = null;
            ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, ref fpVelocities, uniqueFacePoints);
            return fpVelocities;
        }

        /// <summary>
        /// Computes sloping velocities at nodes using a weighted least squares approach.  The use of weighting imparts
        /// a quality of the mesh that is referred to as the Duality of the mesh.  Ie the triangulation of the mesh 1/r^2
        /// or the voronoi region (somehow) should be more refined to correctly weight this computation.
        /// see: http://hpc.ucdavis.edu/GrUMMP/UserManual/node7.html#SECTION00022000000000000000
        /// </summary>
        /// <param name="perpendicularFaceVelocities"></param>
        /// <param name="faceWSs"></param>
        /// <param name="fpVelocities"></param>
        /// <param name="uniqueFacePts"></param>
        private void ComputeSlopingFacepointVelocities_LeastSquares(float[] perpendicularFaceVelocities, FaceValues[] faceWSs, ref FacePointVels[] fpVelocities, IList<int> uniqueFacePts = null)
        {
            // The caller's array is reused only when its length matches the facepoint count;
            // otherwise a new one replaces it through the ref parameter.
            if (fpVelocities == null || fpVelocities.Length != FacePoints.Count)
            {
                fpVelocities = new FacePointVels[FacePoints.Count];
            }
            // A ref parameter cannot be captured by the lambdas below, so a local copy of the
            // reference is used. Writes through it still land in the caller's array.
            FacePointVels[] lFPVels = fpVelocities;

            //ensure the face velocity parameters are filled in
            EnsureFaceVelocityParameters();

            // A null or empty subset recomputes every facepoint. A subset recomputes only the
            // listed indices and leaves the rest of the array as it was.
            if (uniqueFacePts.IsNullOrEmpty())
            {
                // Chunk bounds are inclusive, as the loop uses <=. Each index writes only its own
                // slot, so chunks do not write the same entry unless the subset lists an index
                // twice.
                Utility.Parallel.SmartFor(FacePoints.Count, (start, finish) =>
                {
                    for (int fpIdx = start; fpIdx <= finish; fpIdx++)
                    {
                        lFPVels[fpIdx] = ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fpIdx, perpendicularFaceVelocities, faceWSs);
                    }
                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFacePts.Count, (start, finish) =>
                {
                    for (int j = start; j <= finish; j++)
                    {
                        int fpIdx = uniqueFacePts[j];
                        lFPVels[fpIdx] = ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fpIdx, perpendicularFaceVelocities, faceWSs);
                    }
                }, 4000);
            }
        }

        /// <summary>
        /// Computes sloping facepoint velocities using an average of the true cell state velocity computes
        /// This should happen anytime a cell knows that it has a partially dry face.
        /// uses an arithmetic average.
        /// </summary>
        /// <param name="faceTrueVels"></param>
        /// <param name="faceWSs"></param>
        /// <param name="uniqueFacePts"></param>
        public FacePointVels[] ComputeSlopingFacepointVelocities_AvgTrueVels(Tuple<Vector, Vector>[] faceTrueVels, FaceValues[] faceWSs, IList<int> uniqueFacePts = null)
        {
            // Same wrapper pattern: a new array is always returned, with default entries for
            // unlisted facepoints.
            FacePointVels[] fpVelocities = null;
            ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels, faceWSs, ref fpVelocities, uniqueFacePts);
            return fpVelocities;
        }
        private void ComputeSlopingFacepointVelocities_AvgTrueVels(Tuple<Vector, Vector>[] faceTrueVels, FaceValues[] faceWSs, ref FacePointVels[] fpVelocities, IList<int> uniqueFacePts = null)
        {
            // Follows the same allocation and subset rules as the least-squares overload; only the
            // per-point method differs.
            if (fpVelocities == null || fpVelocities.Length != FacePoints.Count)
            {
                fpVelocities = new FacePointVels[FacePoints.Count];
            }
            FacePointVels[] lFPVels = fpVelocities;

            EnsureFaceVelocityParameters();
            if (uniqueFacePts.IsNullOrEmpty())
            {
                Utility.Parallel.SmartFor(FacePoints.Count, (start, finish) =>
                {
                    for (int fpIdx = start; fpIdx <= finish; fpIdx++)
                    {
                        lFPVels[fpIdx] = ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fpIdx, faceTrueVels, faceWSs);
                    }
                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFacePts.Count, (start, finish) =>
                {
                    for (int j = start; j <= finish; j++)
                    {
                        int fpIdx = uniqueFacePts[j];
                        lFPVels[fpIdx] = ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fpIdx, faceTrueVels, faceWSs);
                    }
                }, 4000);
            }
        }

        /// <summary>
        /// Computes a two-sided velocity per face with the averaged C stencil. The array is always
        /// new, so faces outside uniqueFaces keep null entries.
        /// </summary>
        public Tuple<Vector, Vector>[] ComputeFaceTrueVelocities_CStencilAveraged(FaceValues[] faceWSValues, float[] facePerpVelocities, IList<int> uniqueFaces = null)
        {
            var trueVels = new Tuple<Vector, Vector>[FaceCount];

            if (uniqueFaces.IsNullOrEmpty())
            {
                Utility.Parallel.SmartFor(FaceCount, (start, stop) =>
                {
                    for (int i = start; i <= stop; i++)
                    {
                        //Facevelocity using the M-point method
                        trueVels[i] = ComputeFaceVelocity_CAveragedStencil(i, facePerpVelocities, faceWSValues);
                    }
                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFaces.Count, (start, stop) =>
                {
                    for (int j = start; j <= stop; j++)
                    {
                        int i = uniqueFaces[j];
                        trueVels[i] = ComputeFaceVelocity_CAveragedStencil(i, facePerpVelocities, faceWSValues);
                    }
                }, 4000);
            }
            return trueVels;
        }

        #region Helpers

        /// <summary>
        /// For each of the face's two cells, builds the normal matrix of three unit normals: the
        /// face itself and its clockwise and counterclockwise neighbours in that cell. Both
        /// stencils are completed here so callers can solve with them directly.
        /// </summary>
        private void ComputeStencils(int fidx, out FaceVelocityCoef stencilA, out FaceVelocityCoef stencilB)
        {
            stencilA = new FaceVelocityCoef();
            stencilB = new FaceVelocityCoef();

            var face = Faces[fidx];
            //build out both M-Point stencils
            var cell1 = Cells[face.cellA];
            var cell2 = Cells[face.cellB];

            //Stencil 1
            int f1cwidx = cell1.NextCWFaceByGlobalIndex(fidx);
            int f1ccwidx = cell1.NextCCWFaceByGlobalIndex(fidx);
            stencilA.AddFaceNormal(FaceNormal(f1cwidx));
            stencilA.AddFaceNormal(FaceNormal(f1ccwidx));
            stencilA.AddFaceNormal(FaceNormal(fidx));
            stencilA.Complete();

            //Stencil 2
            int f2cwidx = cell2.NextCWFaceByGlobalIndex(fidx);
            int f2ccwidx = cell2.NextCCWFaceByGlobalIndex(fidx);
            stencilB.AddFaceNormal(FaceNormal(f2cwidx));
            stencilB.AddFaceNormal(FaceNormal(f2ccwidx));
            stencilB.AddFaceNormal(FaceNormal(fidx));
            stencilB.Complete();
        }

        /// <summary>
        /// Returns each side's reconstructed face velocity without averaging: Item1 comes from
        /// cellA's stencil and Item2 from cellB's.
        /// </summary>
        public Tuple<Vector, Vector> ComputeFaceVelocity_CIndependentStencil(int fIdx, float[] perpendicularFaceVelocities, FaceValues[] faceWSs)
        {
            var face = Faces[fIdx];

            //build out both M-Point stencils
            var cell1 = Cells[face.cellA];
            var cell2 = Cells[face.cellB];

            //gather our face normal data
            var faceNormal = FaceNormal(fIdx);
            float outsideVel = perpendicularFaceVelocities[fIdx];

            ComputeStencils(fIdx, out var CellAStencil, out var CellBStencil);

            //Stencil 1
            int f1cwidx = cell1.NextCWFaceByGlobalIndex(fIdx);
            int f1ccwidx = cell1.NextCCWFaceByGlobalIndex(fIdx);
            var f1cwnorm = FaceNormal(f1cwidx);
            var f1ccwnorm = FaceNormal(f1ccwidx);
            float f1cwvel = perpendicularFaceVelocities[f1cwidx];
            float f1ccwvel = perpendicularFaceVelocities[f1ccwidx];

            // These flags carry each neighbour's IsHydraulicallyConnected value into the solve's
            // connected parameters.
            bool f1cwDry = faceWSs[f1cwidx].IsHydraulicallyConnected;
            bool f1cczDry = faceWSs[f1ccwidx].IsHydraulicallyConnected;
            var result1 = SolveFaceVectorC(CellAStencil, faceNormal, outsideVel, f1cwnorm, f1cwvel, f1cwDry, f1ccwnorm, f1ccwvel, f1cczDry);

            //Stencil 2
            int f2cwidx = cell2.NextCWFaceByGlobalIndex(fIdx);
            int f2ccwidx = cell2.NextCCWFaceByGlobalIndex(fIdx);
            var f2cwnorm = FaceNormal(f2cwidx);
            var f2ccwnorm = FaceNormal(f2ccwidx);
            float f2cwvel = perpendicularFaceVelocities[f2cwidx];
            float f2ccwvel = perpendicularFaceVelocities[f2ccwidx];

            bool f2cwDry = faceWSs[f2cwidx].IsHydraulicallyConnected;
            bool f2cczDry = faceWSs[f2ccwidx].IsHydraulicallyConnected;
            var result2 = SolveFaceVectorC(CellBStencil, faceNormal, outsideVel, f2cwnorm, f2cwvel, f2cwDry, f2ccwnorm, f2ccwvel, f2cczDry);

            return new Tuple<Vector, Vector>(result1, result2);
        }

        /// <summary>
        /// Method for velocity computation using the Arithmetic Average of the cell1 side and cell2 side fits for face volcoties
        /// </summary>
        /// <param name="fIdx"></param>
        /// <param name="perpendicularFaceVelocities"></param>
        /// <param name="faceWSs"></param>
        /// <returns></returns>
        public Tuple<Vector, Vector> ComputeFaceVelocity_CAveragedStencil(int fIdx, float[] perpendicularFaceVelocities, FaceValues[] faceWSs)
        {
            // Makes the same two stencil solves as the independent version; it differs only in how
            // a connected face is handled below.
            var face = Faces[fIdx];

            //build out both M-Point stencils
            var cell1 = Cells[face.cellA];
            var cell2 = Cells[face.cellB];

            //gather our face normal data
            var faceNormal = FaceNormal(fIdx);
            float outsideVel = perpendicularFaceVelocities[fIdx];

            ComputeStencils(fIdx, out var CellAStencil, out var CellBStencil);

            //Stencil 1
            int f1cwidx = cell1.NextCWFaceByGlobalIndex(fIdx);
            int f1ccwidx = cell1.NextCCWFaceByGlobalIndex(fIdx);
            var f1cwnorm = FaceNormal(f1cwidx);
            var f1ccwnorm = FaceNormal(f1ccwidx);
            float f1cwvel = perpendicularFaceVelocities[f1cwidx];
            float f1ccwvel = perpendicularFaceVelocities[f1ccwidx];

            bool f1cwDry = faceWSs[f1cwidx].IsHydraulicallyConnected;
            bool f1cczDry = faceWSs[f1ccwidx].IsHydraulicallyConnected;
            var result1 = SolveFaceVectorC(CellAStencil, faceNormal, outsideVel, f1cwnorm, f1cwvel, f1cwDry, f1ccwnorm, f1ccwvel, f1cczDry);

            //Stencil 2
            int f2cwidx = cell2.NextCWFaceByGlobalIndex(fIdx);
            int f2ccwidx = cell2.NextCCWFaceByGlobalIndex(fIdx);
            var f2cwnorm = FaceNormal(f2cwidx);
            var f2ccwnorm = FaceNormal(f2ccwidx);
            float f2cwvel = perpendicularFaceVelocities[f2cwidx];
            float f2ccwvel = perpendicularFaceVelocities[f2ccwidx];

            bool f2cwDry = faceWSs[f2cwidx].IsHydraulicallyConnected;
            bool f2cczDry = faceWSs[f2ccwidx].IsHydraulicallyConnected;
            var result2 = SolveFaceVectorC(CellBStencil, faceNormal, outsideVel, f2cwnorm, f2cwvel, f2cwDry, f2ccwnorm, f2ccwvel, f2cczDry);

            // A connected face gets one shared velocity, the mean of both sides, in both tuple
            // slots; (1,0) and (3,2) give (2,1). An unconnected face keeps the two sides separate.
            if (faceWSs[fIdx].IsHydraulicallyConnected)
            {
                var faceVal = new Vector((result1.X + result2.X) / 2.0, (result1.Y + result2.Y) / 2.0);
                return new Tuple<Vector, Vector>(faceVal, faceVal);
            }
            return new Tuple<Vector, Vector>(result1, result2);
        }

        /// <summary>
        /// Gathers the same inputs as the independent stencil, but throws NotSupportedException for
        /// a hydraulically connected face. Other faces get both sides, unaveraged.
        /// </summary>
        public Tuple<Vector, Vector> ComputeFaceVelocity_CandHStencil(int fIdx, float[] perpendicularFaceVelocities, FaceValues[] faceWSs)
        {
            //main face index
            var face = Faces[fIdx];
            //main face info
            var faceNormal = FaceNormal(fIdx);
            float outsideVel = perpendicularFaceVelocities[fIdx];
            bool lInterior = faceWSs[fIdx].IsHydraulicallyConnected;

            ComputeStencils(fIdx, out var CellAStencil, out var CellBStencil);

            //CellA Faces
            var cell1 = Cells[face.cellA];
            int f1cwidx = cell1.NextCWFaceByGlobalIndex(fIdx);
            int f1ccwidx = cell1.NextCCWFaceByGlobalIndex(fIdx);
            var f1cwnorm = FaceNormal(f1cwidx);
            var f1ccwnorm = FaceNormal(f1ccwidx);
            float f1cwvel = perpendicularFaceVelocities[f1cwidx];
            float f1ccwvel = perpendicularFaceVelocities[f1ccwidx];
            bool f1cwDry = faceWSs[f1cwidx].IsHydraulicallyConnected;
            bool f1cczDry = faceWSs[f1ccwidx].IsHydraulicallyConnected;

            //CellB faces
            var cell2 = Cells[face.cellB];
            int f2cwidx = cell2.NextCWFaceByGlobalIndex(fIdx);
            int f2ccwidx = cell2.NextCCWFaceByGlobalIndex(fIdx);
            var f2cwnorm = FaceNormal(f2cwidx);
            var f2ccwnorm = FaceNormal(f2ccwidx);
            float f2cwvel = perpendicularFaceVelocities[f2cwidx];
            float f2ccwvel = perpendicularFaceVelocities[f2ccwidx];
            bool f2cwDry = faceWSs[f2cwidx].IsHydraulicallyConnected;
            bool f2cczDry = faceWSs[f2ccwidx].IsHydraulicallyConnected;

            if (lInterior)
            {
                // All neighbour lookups run before this check, so an index error from them
                // surfaces ahead of this exception.
                throw new NotSupportedException();
            }

            var result1 = SolveFaceVectorC(CellAStencil, faceNormal, outsideVel, f1cwnorm, f1cwvel, f1cwDry, f1ccwnorm, f1ccwvel, f1cczDry);
            var result2 = SolveFaceVectorC(CellBStencil, faceNormal, outsideVel, f2cwnorm, f2cwvel, f2cwDry, f2ccwnorm, f2ccwvel, f2cczDry);

            return new Tuple<Vector, Vector>(result1, result2);
        }

        /// <summary>
        /// Keeps the face's own normal velocity exactly and takes only the tangential part from a
        /// least-squares fit of the face and its two neighbours. Example: with normal (1,0) the
        /// bearing is (0,-1), and a fit of (2,3) projects to -3. The tangential part is then (0,3),
        /// and with normal velocity 2 the result is (2,3).
        /// </summary>
        Vector SolveFaceVectorC(FaceVelocityCoef coefMatrix, Vector faceNormal, float faceVelocity, 
            Vector cwFaceNormal, float cwFaceVelocity, bool cwFaceConnected, 
            Vector ccwFaceNormal, float ccwFaceVelocity, bool ccwFaceConnected)
        {
            //start off by getting our unit bearing
            var bearingVector = new Vector(faceNormal.Y, -faceNormal.X);

            //initialize our accumulator
            double dotAccum = 0.0;

            //we only need to summ over the velocity terms if we know we have a connected face
            if (cwFaceConnected || ccwFaceConnected)
            {
                // The tangential part is fitted only when at least one neighbour is connected;
                // otherwise dotAccum stays zero and the result is faceVelocity times the normal
                // alone.
                double xAccum = cwFaceNormal.X * cwFaceVelocity;
                double yAccum = cwFaceNormal.Y * cwFaceVelocity;
                xAccum += ccwFaceNormal.X * ccwFaceVelocity;
                yAccum += ccwFaceNormal.Y * ccwFaceVelocity;
                xAccum += faceNormal.X * faceVelocity;
                yAccum += faceNormal.Y * faceVelocity;

                // Adjugate solve with the completed stencil matrix, projected on the bearing. The
                // bearing is the unit normal turned a quarter turn clockwise, so it also has unit
                // length.
                double lower_diag_x = coefMatrix.A22 * xAccum - coefMatrix.A12 * yAccum;
                double lower_diag_y = -coefMatrix.A12 * xAccum + coefMatrix.A11 * yAccum;
                dotAccum = lower_diag_x * bearingVector.X + lower_diag_y * bearingVector.Y;
            }

            // Bearing and normal are orthogonal unit vectors, so the two parts add without
            // overlap, and projecting the result on the normal gives back faceVelocity.
            var orthogComp = new Vector(dotAccum * bearingVector.X, dotAccum * bearingVector.Y);
            var normComp = new Vector(faceVelocity * faceNormal.X, faceVelocity * faceNormal.Y);
            return new Vector(normComp.X + orthogComp.X, normComp.Y + orthogComp.Y);
        }

        /// <summary>
        /// Variant whose right-hand side sums two neighbours from each side of the face, four faces
        /// in all, and leaves out the face itself. It always adds a tangential part, with no
        /// connection test.
        /// </summary>
        Vector SolveFaceVectorH(FaceVelocityCoef coefMatrix, Vector faceNormal, float faceVelocity,
            Vector cwAFaceNormal, float cwAFaceVelocity,
            Vector ccwAFaceNormal, float ccwAFaceVelocity,
            Vector cwBFaceNormal, float cwBFaceVelocity,
            Vector ccwBFaceNormal, float ccwBFaceVelocity)
        {
            //start off by getting our unit bearing
            var bearingVector = new Vector(faceNormal.Y, -faceNormal.X);

            double xAccum = cwAFaceNormal.X* cwAFaceVelocity;
            double yAccum = cwAFaceNormal.Y* cwAFaceVelocity;
            xAccum += ccwAFaceNormal.X * ccwAFaceVelocity;
            yAccum += ccwAFaceNormal.Y * ccwAFaceVelocity;

            xAccum += cwBFaceNormal.X* cwBFaceVelocity;
            yAccum += cwBFaceNormal.Y* cwBFaceVelocity;
            xAccum += ccwBFaceNormal.X * ccwBFaceVelocity;
            yAccum += ccwBFaceNormal.Y * ccwBFaceVelocity;

            double lower_diag_x = coefMatrix.A22 * xAccum - coefMatrix.A12 * yAccum;
            double lower_diag_y = -coefMatrix.A12 * xAccum + coefMatrix.A11 * yAccum;
            double dotAccum = lower_diag_x * bearingVector.X + lower_diag_y * bearingVector.Y;

            var orthogComp = new Vector(dotAccum * bearingVector.X, dotAccum * bearingVector.Y);
            var normComp = new Vector(faceVelocity * faceNormal.X, faceVelocity * faceNormal.Y);
            return new Vector(normComp.X + orthogComp.X, normComp.Y + orthogComp.Y);
        }

        #endregion

        #endregion
        #region ShearAndDerivedProperties

        /// <summary>
        /// For each connected face, averages the velocities that the face's two end facepoints
        /// computed for it. Unconnected faces and faces outside uniqueFaces keep the array's
        /// default entries.
        /// </summary>
        public Vector[] ComputeFaceTrueVelocities(FaceValues[] faceWSValues, FacePointVels[] fpVels, IList<int> uniqueFaces = null)
        {
            var trueVels = new Vector[FaceCount];
            if (uniqueFaces.IsNullOrEmpty())
            {
                Utility.Parallel.SmartFor(FaceCount, (start, stop) =>
                {
                    for (int i = start; i <= stop; i++)
                    {
                        var faceValue = faceWSValues[i];
                        if (faceValue.IsHydraulicallyConnected)
                        {
                            var face = Faces[i];
                            var cellA = Cells[face.cellA];
                            //in this case we'll just average the velocities at the facepoints
                            var fpA = FacePoints[face.fpA];
                            var fpB = FacePoints[face.fpB];

                            // Velocity[k] is the per-local-face result of the facepoint solves, so
                            // fpVels must hold results for both end points. IndexOf returns -1
                            // when the face is missing from a point's list, and that index then
                            // fails.
                            var fpAContribution = fpVels[face.fpA].Velocity[fpA.Faces.IndexOf(i)];
                            var fpBContribution = fpVels[face.fpB].Velocity[fpB.Faces.IndexOf(i)];
                            var truVel = new Vector((fpAContribution.X + fpBContribution.X) / 2.0, (fpAContribution.Y + fpBContribution.Y) / 2.0);
                            trueVels[i] = truVel;
                        }
                    }

                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFaces.Count, (start, stop) =>
                {
                    for (int j = start; j <= stop; j++)
                    {
                        int i = uniqueFaces[j];
                        var faceValue = faceWSValues[i];
                        if (faceValue.IsHydraulicallyConnected)
                        {
                            var face = Faces[i];
                            var cellA = Cells[face.cellA];
                            //in this case we'll just average the velocities at the facepoints
                            var fpA = FacePoints[face.fpA];
                            var fpB = FacePoints[face.fpB];

                            var fpAContribution = fpVels[face.fpA].Velocity[fpA.Faces.IndexOf(i)];
                            var fpBContribution = fpVels[face.fpB].Velocity[fpB.Faces.IndexOf(i)];
                            var truVel = new Vector((fpAContribution.X + fpBContribution.X) / 2.0, (fpAContribution.Y + fpBContribution.Y) / 2.0);
                            trueVels[i] = truVel;
                        }
                    }

                }, 4000);
            }
            return trueVels;
        }

        /// <summary>
        /// Applies factor·n²·V²/R^(1/3) to each velocity component separately, so each component
        /// comes out non-negative. Example: factor 9810, u = 1, v = 0, n = 0.03 and R = 1 give
        /// tau_u = 9810·0.0009 = 8.829 and tau_v = 0.
        /// </summary>
        public Vector[] ComputeFaceTrueShear(Vector[] faceTrueVels, float[] faceMann, float[] faceHydrRad, IList<int> uniqueFaces = null)
        {
            var shears = new Vector[FaceCount];
            double factor = 0.0;
            // Units come from shared static settings, so the same inputs give different results if
            // SharedData.Units changes between calls. Any other unit system throws before any work
            // is done.
            if (SharedData.Units == UnitSystem.SI)
            {
                factor = siGamma;
            }
            else if (SharedData.Units == UnitSystem.USCustomary)
            {
                factor = 28.258361123740826;
            }
            else
            {
                throw new NotSupportedException();
            }

            if (uniqueFaces.IsNullOrEmpty())
            {
                Utility.Parallel.SmartFor(FaceCount, (start, stop) =>
                {
                    for (int i = start; i <= stop; i++)
                    {
                        double u = faceTrueVels[i].X;
                        double v = faceTrueVels[i].Y;
                        float n = faceMann[i];
                        double R = faceHydrRad[i];

                        // Zero velocity or zero hydraulic radius gives a zero vector, which also
                        // avoids dividing by R^(1/3) = 0.
                        if ((u == 0 && v == 0) || R == 0)
                        {
                            shears[i] = new Vector();
                        }
                        else
                        {
                            double tau_u = factor * u * u * n * n / Math.Pow(R, 1d / 3d);
                            double tau_v = factor * v * v * n * n / Math.Pow(R, 1d / 3d);
                            shears[i] = new Vector(tau_u, tau_v);
                        }
                    }
                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFaces.Count, (start, stop) =>
                {
                    for (int j = start; j <= stop; j++)
                    {
                        int i = uniqueFaces[j];
                        double u = faceTrueVels[i].X;
                        double v = faceTrueVels[i].Y;
                        float n = faceMann[i];
                        double R = faceHydrRad[i];

                        if ((u == 0 && v == 0) || R == 0)
                        {
                            shears[i] = new Vector();
                        }
                        else
                        {
                            double tau_u = factor * u * u * n * n / Math.Pow(R, 1d / 3d);
                            double tau_v = factor * v * v * n * n / Math.Pow(R, 1d / 3d);
                            shears[i] = new Vector(tau_u, tau_v);
                        }
                    }
                }, 4000);
            }
            return shears;

        }

        /// <summary>
        /// Scalar face shear from the velocity normal to each face, returned as float. Faces
        /// outside uniqueFaces stay 0.
        /// </summary>
        public float[] ComputeFaceNormalShear(float[] faceNormalVels, float[] faceMann, float[] faceHydrRad, IList<int> uniqueFaces = null)
        {
            var shears = new float[FaceCount - 1 + 1];
            double factor = 0.0;
            if (SharedData.Units == UnitSystem.SI)
            {
                factor = siGamma;
            }
            else if (SharedData.Units == UnitSystem.USCustomary)
            {
                factor = 28.258361123740826;
            }
            else
            {
                throw new NotSupportedException();
            }

            if (uniqueFaces.IsNullOrEmpty())
            {
                Utility.Parallel.SmartFor(FaceCount, (start, stop) =>
                {
                    for (int i = start; i <= stop; i++)
                    {
                        float vn = faceNormalVels[i];
                        float n = faceMann[i];
                        float R = faceHydrRad[i];
                        // Same zero guards as the vector version. vn is squared, so flow in either
                        // direction gives the same positive shear.
                        if (vn == 0f || R == 0f)
                        {
                            shears[i] = 0f;
                        }
                        else
                        {
                            shears[i] = (float)(factor * vn * vn * n * n / Math.Pow(R, 1d / 3d));
                        }
                    }
                }, 4000);
            }
            else
            {
                Utility.Parallel.SmartFor(uniqueFaces.Count, (start, stop) =>
                {
                    for (int j = start; j <= stop; j++)
                    {
                        int i = uniqueFaces[j];
                        float vn = faceNormalVels[i];
                        float n = faceMann[i];
                        float R = faceHydrRad[i];
                        if (vn == 0f || R == 0f)
                        {
                            shears[i] = 0f;
                        }
                        else
                        {
                            shears[i] = (float)(factor * vn * vn * n * n / Math.Pow(R, 1d / 3d));
                        }
                    }
                }, 4000);
            }

            return shears;
        }

        /// <summary>
        /// For each facepoint in turn, fits a plane through the non-zero hydraulic depths of its
        /// faces and evaluates it at the point.
        /// </summary>
        public float[] ComputeAllFacepointHydrDepths(float[] faceHydrDepths, Func<int, Point> GetFaceLoc)
        {
            float[] facepointHydDepths = new float[FacePointCount - 1 + 1];
            for (int fpIdx = 0; fpIdx <= FacePointCount - 1; fpIdx++)
            {
                var fPoint = FacePoints[fpIdx];
                var planarRegression = new PlanarRegression(fPoint.Point);
                for (int j = 0; j < fPoint.Faces.Count; j++)
                {
                    int fIdx = fPoint.Faces[j];
                    float hydrDepthIDx = faceHydrDepths[fIdx];
                    // Zero depths are left out of the fit rather than pulling it down. A point
                    // whose faces are all zero gets 0 without calling SolveZ.
                    if (hydrDepthIDx != 0f)
                    {
                        planarRegression.Add(GetFaceLoc(fIdx), hydrDepthIDx);
                    }
                }
                if (planarRegression.Count == 0)
                {
                    facepointHydDepths[fpIdx] = 0f;
                }
                else
                {
                    facepointHydDepths[fpIdx] = (float)planarRegression.SolveZ();
                }
            }
            return facepointHydDepths;
        }

        #endregion
        #region WaterAndPressureComputes
        /// <summary>
        /// Derives the water surface seen on each side of face f from the two adjacent cell
        /// surfaces, and classifies the hydraulic connection between them. A dry side is reported
        /// as -9999, and a dry or perimeter face is never marked connected.
        /// </summary>
        public FaceValues ComputeFaceWSsBENPrev(int f, float cellWSA, float cellWSB)
        {
            Face face = Faces[f];
            FaceValues fwss;
            int cellA_ID = face.cellA;
            int cellB_ID = face.cellB;
            Cell cellA = Cells[cellA_ID];
            Cell cellB = Cells[cellB_ID];

            // Minimum elevations come from the mesh per cell index. The face's own minimum
            // elevation, faceElev, is the threshold for the comparisons below.
            float cellAmin = _mesh.CellMinimumElevations[cellA_ID];
            float cellBmin = _mesh.CellMinimumElevations[cellB_ID];

            float faceElev = face.MinimumElevation;
            bool cellAisVoid = _mesh.CellIsVirtual(cellA_ID);
            bool cellBisVoid = _mesh.CellIsVirtual(cellB_ID);

            // A virtual cell takes faceElev as its minimum. cellA is tested first, so if both
            // cells are virtual only cellA is adjusted.
            if (cellAisVoid)
            {
                cellAmin = faceElev;
            }
            else if (cellBisVoid)
            {
                cellBmin = faceElev;
            }

            // The 0.001 tolerance treats a surface barely above the cell's lowest point as dry; a
            // minimum of 10 with a surface of 10.0005 is dry.
            bool ADry = cellWSA <= cellAmin + 0.001;
            bool BDry = cellWSB <= cellBmin + 0.001;

            // Perimeter faces keep each side's own surface, or -9999 when dry, and stay
            // unconnected even when both sides are wet.
            if (ADry || BDry || _mesh.FaceIsPerimeter(f))
            {
                fwss.ValueA = (ADry ? -9999f : cellWSA);
                fwss.ValueB = (BDry ? -9999f : cellWSB);
                fwss.HydraulicConnection = HydraulicConnection.None;
            }
            else if (cellWSA <= faceElev && cellWSB <= faceElev)
            {
                //Shallow Negatively Sloping Friction Case.
                fwss.ValueA = cellWSA;
                // Both surfaces are at or below faceElev, so each side keeps its own level and the
                // face stays unconnected.
                fwss.ValueB = cellWSB;
                fwss.HydraulicConnection = HydraulicConnection.None;
            }
            else
            {
                //first we need to determine the direction of flow and the regression result
                float wsHigh = 0;
                float zLow = 0;
                // The higher surface drives the flow, and zLow is the minimum elevation of that
                // higher cell, not of the lower one.
                if (cellWSA > cellWSB)
                {
                    //We might have conrtrolling since we don't use the elevation drop in the friction formula when A is high.
                    wsHigh = cellWSA;
                    zLow = cellAmin;
                }
                else
                {
                    wsHigh = cellWSB;
                    zLow = cellBmin;
                }

                //compute the drop available to push flow along
                float faceZdrop = cellBmin - cellAmin;

                //now check to see if we have an adverse pressure gradient
                if ((cellWSB - cellWSA) * faceZdrop <= 0)
                {
                    //Backfill Flat or Positive Sloping Friction Case.
                    fwss.ValueA = wsHigh;
                    // Flow against the bed step, or a flat bed with zero drop, falls into
                    // backfill, and both sides see the higher surface. Because a zero drop lands
                    // here, the later divisions by faceZdrop never see zero.
                    fwss.ValueB = wsHigh;
                    fwss.HydraulicConnection = HydraulicConnection.Backfill;
                }
                else
                {
                    //first we'll record the magnitude if the drop, since we know the direction
                    faceZdrop = Math.Abs(faceZdrop);

                    //now we need to determine what type of velocity drop we experience along
                    //the contorlling side / barrel
                    float gradeDrop = wsHigh - zLow;
                    // The deep case applies when the head above the high cell's minimum is at
                    // least twice the bed drop; both sides then take the higher surface.
                    if (gradeDrop >= 2.0f * faceZdrop)
                    {
                        //Downhill Deep or Positive Sloping Friction Case.
                        fwss.ValueA = wsHigh;
                        fwss.ValueB = wsHigh;
                        fwss.HydraulicConnection = HydraulicConnection.DownhillDeep;
                    }
                    else
                    {
                        //the computation
                        float zHighFlatSubComputation = Math.Min(cellWSA, cellWSB);
                        float zHighZFaceSubComputation = Math.Max(faceElev, zHighFlatSubComputation);
                        float drawDownHead = zHighZFaceSubComputation - zLow;
                        // Otherwise the level is projected up from the higher of faceElev and the
                        // lower surface. Example: minimums 10 (A) and 8 (B), faceElev 11, surfaces
                        // 12 and 11.5 give drop 2, gradeDrop 2 and drawDownHead 1.5. So projVel =
                        // 11.5 + (4 − 2.25)/4 = 11.9375, the shallow case, since gradeDrop is not
                        // above the drop.
                        float projVel = zHighZFaceSubComputation + ((gradeDrop * gradeDrop - drawDownHead * drawDownHead) / (2.0f* faceZdrop));

                        if (gradeDrop > faceZdrop)
                        {
                            //Downhill Intermediate type linear transition Negatively Sloping Friction Case
                            //in this case we linearly transition between the high value and the out value
                            //by a blending coeficient, that should go to zero at the point where gradeDrop == faceZdrop
                            projVel = ((2.0f * faceZdrop - gradeDrop) * projVel + (gradeDrop - faceZdrop) * wsHigh) / faceZdrop;
                            fwss.HydraulicConnection = HydraulicConnection.DownhillIntermediate;
                        }
                        else
                        {
                            //Downhill Shallow or NegativelySloping Friction Case.
                            fwss.HydraulicConnection = HydraulicConnection.DownhillShallow;
                        }

                        //Positively or Negatively Sloping Friction Case.
                        fwss.ValueA = projVel;
                        fwss.ValueB = projVel;
                    }
                }
            }
            return fwss;
        }

        /// <summary>
        /// Classifies the face like ComputeFaceWSsBENPrev, with two differences. A virtual cell's
        /// side is reported as -9999 instead of having its minimum replaced, and a levee case lets
        /// each side keep its own level.
        /// </summary>
        public FaceValues ComputeFaceWSsNew(int f, float cellWSA, float cellWSB)
        {
            Face face = Faces[f];
            FaceValues fwss;

            int cellA_ID = face.cellA;
            int cellB_ID = face.cellB;

            float cellAmin = _mesh.CellMinimumElevations[cellA_ID];
            float cellBmin = _mesh.CellMinimumElevations[cellB_ID];
            float faceElev = face.MinimumElevation;

            bool ADry = cellWSA <= cellAmin + 0.001;
            bool BDry = cellWSB <= cellBmin + 0.001;

            // helpful discussion: http://babel1.glg.msu.edu/soils/Internet/Soils_for_Engineers/Energy-Force_Balance/web_energy_force_balance/comparison_table.html
            if (ADry || BDry || _mesh.FaceIsPerimeter(f))
            {
                // A virtual cell's side is reported as -9999 even when its level is above its
                // minimum.
                fwss.ValueA = (ADry || _mesh.CellIsVirtual(cellA_ID) ? -9999f : cellWSA);
                fwss.ValueB = (BDry || _mesh.CellIsVirtual(cellB_ID) ? -9999f : cellWSB);
                fwss.HydraulicConnection = HydraulicConnection.None;
            }
            //otherwise check for flat or positive friction conditions 
            else if (cellWSA <= faceElev && cellWSB <= faceElev)
            {
                //Shallow Negatively Sloping Friction Case.
                fwss.ValueA = cellWSA;
                fwss.ValueB = cellWSB;
                fwss.HydraulicConnection = HydraulicConnection.None;
            }
            else
            {
                //first we need to determine the direction of flow
                float wsHigh;
                int idx;
                float wsLow;
                float zLow;
                // idx records which cell is high, so the levee case knows which side receives the
                // high value.
                if (cellWSA > cellWSB)
                {
                    idx = cellA_ID;
                    wsHigh = cellWSA;
                    wsLow = cellWSB;
                    zLow = cellAmin;
                }
                else
                {
                    idx = cellB_ID;
                    wsHigh = cellWSB;
                    wsLow = cellWSA;
                    zLow = cellBmin;
                }

                //compute the drop available to push flow along
                float faceZdrop = cellBmin - cellAmin;

                //check to see if we have an adverse pressure gradient
                bool adverseGradient = (cellWSB - cellWSA) * faceZdrop <= 0f;
                // adverseGradient is fixed before the absolute value is taken. A flat bed counts
                // as adverse, so the divisions by faceZdrop below always see a positive drop.
                faceZdrop = Math.Abs(faceZdrop);

                float gradeDrop = wsHigh - zLow;
                float minElev = Math.Max(faceElev, wsLow);
                float drawHead = minElev - zLow;
                // In this branch at least one surface is above faceElev, so wsHigh > faceElev and
                // drawDownLength is positive, keeping the ratio below finite.
                float drawDownLength = wsHigh - faceElev;

                //apply the critical level cap, we don't want to cross from subcritical to supercritical level
                AvgWaterSurfaceWithCritCheck(cellWSA, cellWSB, wsHigh, faceElev, out bool capUsed);
                float projWS = wsHigh;
                // Example: surfaces 12 (A) and 9 (B), faceElev 10 and cellA minimum 5. The mean
                // 10.5 is below 10 + 2/3·2 ≈ 11.33, so the cap is used, and 7/2 = 3.5 > 2 makes it
                // a levee: A keeps 12 and B keeps 9.
                bool isLevee = capUsed && (double)gradeDrop / (double)drawDownLength > 2d;

                if (isLevee || adverseGradient)
                {
                    if (isLevee)
                    {
                        //there's a levee on 1 side or the other.  The high side takes the projected value
                        //and the other side keeps its own
                        if (idx == cellA_ID)
                        {
                            fwss.ValueA = projWS;
                            fwss.ValueB = cellWSB;
                        }
                        else
                        {
                            fwss.ValueA = cellWSA;
                            fwss.ValueB = projWS;
                        }
                        fwss.HydraulicConnection = HydraulicConnection.Levee;
                    }
                    else
                    {
                        //backfill condition
                        fwss.ValueA = projWS;
                        fwss.ValueB = projWS;
                        fwss.HydraulicConnection = HydraulicConnection.Backfill;
                    }
                }
                else if (gradeDrop >= 2f * faceZdrop)
                {
                    // grade drop is sufficient for drawdown, treat as deep
                    fwss.ValueA = projWS;
                    fwss.ValueB = projWS;
                    fwss.HydraulicConnection = HydraulicConnection.DownhillDeep;
                }
                else
                {
                    // Uses the same projection and blend as the previous method. projWS equals
                    // wsHigh, so the deep end of the blend again meets the DownhillDeep value.
                    float projVel = minElev + (gradeDrop * gradeDrop - drawHead * drawHead) / (2f * faceZdrop);
                    if (gradeDrop > faceZdrop)
                    {
                        //linearly transition between the projected value and the high value
                        projVel = ((2f * faceZdrop - gradeDrop) * projVel + (gradeDrop - faceZdrop) * projWS) / faceZdrop;
                        fwss.HydraulicConnection = HydraulicConnection.DownhillIntermediate;
                    }
                    else
                    {
                        fwss.HydraulicConnection = HydraulicConnection.DownhillShallow;
                    }

                    fwss.ValueA = projVel;
                    fwss.ValueB = projVel;
                }
            }
            return fwss;
        }

        /// <summary>
        /// Chooses the method from the shared FaceWSMode: Adjusted uses ComputeFaceWSsNew, and
        /// every other mode uses ComputeFaceWSsBENPrev. cellWS is indexed by global cell index.
        /// </summary>
        public FaceValues ComputeFaceWaterSurfaces(int f, float[] cellWS)
        {
            var face = Faces[f];
            if (Geospatial.SharedData.FaceWSMode == FaceWaterSurfaceMode.Adjusted)
            {
                return ComputeFaceWSsNew(f, cellWS[face.cellA], cellWS[face.cellB]);
            }
            else
            {
                return ComputeFaceWSsBENPrev(f, cellWS[face.cellA], cellWS[face.cellB]);
            }
        }

        /// <summary>
        /// Overload for sparse cell data keyed by cell index. Both adjacent cells must be present,
        /// or the lookup throws KeyNotFoundException; forceBensMode selects ComputeFaceWSsBENPrev
        /// whatever the shared mode.
        /// </summary>
        public FaceValues ComputeFaceWaterSurfaces(int f, Dictionary<int,float> cellWS, bool forceBensMode = false)
        {
            var face = Faces[f];
            if (Geospatial.SharedData.FaceWSMode == FaceWaterSurfaceMode.Adjusted && !forceBensMode)
            {
                return ComputeFaceWSsNew(f, cellWS[face.cellA], cellWS[face.cellB]); 
            }
            else
            {
                return ComputeFaceWSsBENPrev(f, cellWS[face.cellA], cellWS[face.cellB]);
            }
        }

        /// <summary>
        /// Ensure that the computed water surface does not cross critical thresholds:
        /// subcritical: https://www.wolframalpha.com/input/?i=.667*(wsj)+-+(-x)+=+0%2C+wsj
        /// supercritical: https://www.wolframalpha.com/input/?i=.5*(wsj)+-+(-x)+=+0%2C+wsj
        /// </summary>
        /// <param name="cellWSA"></param>
        /// <param name="cellWSB"></param>
        /// <param name="maxWSEL"></param>
        /// <param name="minZFace"></param>
        /// <param name="wasCritCapUsed"></param>
        /// <returns></returns>
        private float AvgWaterSurfaceWithCritCheck(float cellWSA, float cellWSB, float maxWSEL, float minZFace, out bool wasCritCapUsed)
        {
            //recall when running super-critical our total energy is basically == to our velocity head, since our depth is small compared to length
            //ergo, similarly to manning's equation, we can use total energy (pseudo energy) balance equations in the form 3/2(v^2/gh) == 1.0 (supercritical)
            //or 2/3(v^2/gh) == 1.0 subcritical
            float arithmeticAvg = (cellWSA + cellWSB) / 2.0f;
            // criticalLevel lies two thirds of the way from minZFace up to maxWSEL; minZFace 10
            // and maxWSEL 13 give 12. The mean is returned only when strictly above it; otherwise
            // the level itself is returned with the flag set.
            float criticalLevel = ((maxWSEL - minZFace) * (2.0f / 3.0f) + minZFace);

            if (arithmeticAvg > criticalLevel)
            {
                wasCritCapUsed = false;
                return arithmeticAvg;
            }
            wasCritCapUsed = true;
            return criticalLevel;
        }

        /// <summary>
        /// Allocates one slot per local face and delegates. If every adjacent surface is dry, all
        /// slots come back as -9999.
        /// </summary>
        public float[] ComputeFacePointWSs(int fp, FaceValues[] faceWSs)
        {
            FacePoint facePt = FacePoints[fp];
            float[] eglFacePointWSs = new float[facePt.Faces.Count];

            ComputeFacePointWSs(fp, facePt, faceWSs, eglFacePointWSs);
            return eglFacePointWSs;
        }

        /// <summary>
        /// Fills facePointWS, one entry per local face, with a surface fitted over each connected
        /// arc around the point. The arc search matches GetHydraulicallyConnectedArc written
        /// inline, and the caller's array must be at least as long as the face list.
        /// </summary>
        public void ComputeFacePointWSs(int fp, FacePoint facePoint, FaceValues[] faceWSs, float[] facePointWS)
        {
            bool allSurfacesDry = true;
            for (int i = 0; i < facePoint.Faces.Count; i++)
            {
                // Every slot is reset to -9999 first. The scan below uses continue rather than
                // break so that all slots are reset before any early return.
                facePointWS[i] = -9999f;
                int fIdx = facePoint.Faces[i];

                //NOTE: this is completely
                //undefined for ValueB and ValueA being some mix of
                //wet or dry, but the results of this function are
                //ignored for values that are not completely dry
                //particuarly in water surface or bed shear computes,
                //velocities and Dvs might be more sensitive to this 
                //calculation
                bool valID1 = faceWSs[fIdx].ValueA != -9999d;
                if (valID1)
                {
                    allSurfacesDry = false;
                    continue;
                }
                bool valID2 = faceWSs[fIdx].ValueB != -9999d;
                if (valID2)
                {
                    allSurfacesDry = false;
                    continue;
                }
            }
            if (allSurfacesDry)
            {
                return;
            }

            PlanarRegression wsRegression = new PlanarRegression(facePoint.Point);

            for (int i = 0; i < facePoint.Faces.Count; i++)
            {
                // Slots filled by an earlier arc are skipped. A slot still at -9999, because its
                // arc had no wet value, is examined again from its own index.
                if (facePointWS[i] != -9999d) continue;

                wsRegression.Clear();

                //Identify if there is a group and locate a starting location
                //--------------------------------------------
                int lcounter = i;
                do
                {
                    lcounter = facePoint.CCWFaceByLocalIndex(lcounter);
                }
                while ((lcounter != i) && faceWSs[facePoint.Faces[lcounter]].IsHydraulicallyConnected);

                int startpos = i;
                if (startpos != lcounter)
                {
                    while (faceWSs[facePoint.Faces[startpos]].IsHydraulicallyConnected)
                        startpos = facePoint.CWFaceByLocalIndex(startpos);
                }
                //--------------------------------------------

                //Once we locate our position, continue on until we reach a face that is not hydraulically connected
                int lpos = startpos;
                double face_ws;
                do
                {
                    //fill our value in and add it to the regression
                    int fIdx = facePoint.Faces[lpos];

                    // Inside the arc each face contributes the side belonging to this point:
                    // ValueA when the point is the face's fpA, ValueB otherwise. The raw value,
                    // even -9999, stays in the slot until a fit overwrites it.
                    if (Faces[fIdx].fpA == fp)
                    {
                        face_ws = faceWSs[fIdx].ValueA;
                    }
                    else
                    {
                        face_ws = faceWSs[fIdx].ValueB;
                    }
                    if (face_ws != -9999d)
                    {
                        // The fit places values at face segment midpoints, not at a
                        // caller-supplied location.
                        Point faceMidPt = Mesh.FaceSegment(fIdx).Midpoint();
                        wsRegression.Add(faceMidPt, face_ws);
                    }
                    facePointWS[lpos] = (float)face_ws;

                    lpos = facePoint.CCWFaceByLocalIndex(lpos);
                }
                while (lpos != lcounter);

                //process final face
                int finalFIdx = facePoint.Faces[lcounter];
                // The closing unconnected face contributes the side opposite to the one used
                // inside the loop: ValueB when this point is fpA.
                if (!faceWSs[finalFIdx].IsHydraulicallyConnected)
                {
                    if (Faces[finalFIdx].fpA == fp)
                    {
                        face_ws = faceWSs[finalFIdx].ValueB;
                    }
                    else
                    {
                        face_ws = faceWSs[finalFIdx].ValueA;
                    }
                    if (face_ws != -9999)
                    {
                        Point faceMidPt = Mesh.FaceSegment(finalFIdx).Midpoint();
                        wsRegression.Add(faceMidPt, face_ws);
                    }
                }

                // If at least one wet value was found, the single fitted level replaces every slot
                // from startpos up to, but not including, the closing face.
                if (wsRegression.Count > 0)
                {
                    float parFacePointWS = (float)wsRegression.SolveZ();
                    lpos = startpos;
                    do
                    {
                        //Save the computed value to all of the faces
                        facePointWS[lpos] = parFacePointWS;
                        lpos = facePoint.CCWFaceByLocalIndex(lpos);
                    }
                    while (lpos != lcounter);
                }

                // startpos equal to lcounter means the arc ran all the way round, so every slot is
                // set and the outer loop can stop.
                if (startpos == lcounter)
                {
                    break;
                }
            }
        }
        #endregion

        #region Cell PrimalVar computes

        /// <summary>
        /// Fits a plane at the cell point through the face values that are not -9999, each placed
        /// where the delegate says. Returns -9999 when no face has a value.
        /// </summary>
        public float GetCellValueFromFaces(int cIdx, float[] faceValues, Func<int, Point> GetFaceApplicationPoint)
        {
            var cell = Cells[cIdx];
            PlanarRegression regression = new PlanarRegression(cell.Point);
            foreach (var fIdx in cell.Faces)
            {
                var value = faceValues[fIdx];
                if (value != -9999d)
                {
                    regression.Add(GetFaceApplicationPoint(fIdx), value);
                }
            }
            if (regression.Count == 0)
            {
                return -9999f;
            }
            return System.Convert.ToSingle(regression.SolveZ());
        }

        /// <summary>
        /// Two-sided overload: each face contributes the side facing this cell, ValueA when the
        /// cell is the face's cellA and ValueB otherwise.
        /// </summary>
        public float GetCellValueFromFaces(int cidx, FaceValues[] faceValues, Func<int, Point> GetFaceApplicationPoint)
        {
            var cell = Cells[cidx];
            PlanarRegression regression = new PlanarRegression(cell.Point);
            foreach (var fIdx in cell.Faces)
            {
                var face = Faces[fIdx];
                float value;
                if (cidx == face.cellA)
                {
                    value = faceValues[fIdx].ValueA;
                }
                else
                {
                    value = faceValues[fIdx].ValueB;
                }

                if (value != -9999d)
                {
                    regression.Add(GetFaceApplicationPoint(fIdx), value);
                }
            }
            if (regression.Count == 0)
            {
                return -9999f;
            }
            return System.Convert.ToSingle(regression.SolveZ());
        }

        /// <summary>
        /// Facepoint version of the same filtered fit, over the faces that meet at the point.
        /// </summary>
        public float GetFacepointValueFromFaces(int fpIdx, float[] faceValues, Func<int, Point> GetFaceApplicationPoint)
        {
            var fp = FacePoints[fpIdx];
            PlanarRegression regression = new PlanarRegression(fp.Point);
            foreach (var fIdx in fp.Faces)
            {
                float value = faceValues[fIdx];
                if (value != -9999d)
                {
                    regression.Add(GetFaceApplicationPoint(fIdx), value);
                }
            }
            if (regression.Count == 0)
            {
                return -9999f;
            }
            return System.Convert.ToSingle(regression.SolveZ());
        }

        /// <summary>
        /// Each face of the cell contributes the facepoint GetFPNext returns for this cell, placed
        /// at that facepoint's own location. -9999 values are skipped, and a cell with none returns
        /// -9999.
        /// </summary>
        public float GetCellValueFromFacePoints(int cidx, float[] fpValues)
        {
            var cell = Cells[cidx];
            PlanarRegression regression = new PlanarRegression(cell.Point);

            foreach (var fIdx in cell.Faces)
            {
                var face = Faces[fIdx];
                var nextFP = face.GetFPNext(cidx);

                var value = fpValues[nextFP];
                if (value != -9999d)
                {
                    var fp = FacePoints[nextFP];
                    regression.Add((Point)fp.Point, value);
                }
            }
            if (regression.Count == 0)
            {
                return -9999f;
            }
            return (float)regression.SolveZ();
        }

        /// <summary>
        /// Averages the two adjacent cell values, falling back to whichever is not -9999. 4 and 6
        /// give 5, 7 and -9999 give 7, and two markers give -9999.
        /// </summary>
        public float GetFaceValueFromCells(int fIdx, float[] cellValues)
        {
            var face = Faces[fIdx];
            var cidx = face.cellA;
            var cidx2 = face.cellB;

            float val = cellValues[cidx];
            float val1 = cellValues[cidx2];

            if (val == -9999d)
            {
                return val1;
            }
            if (val1 == -9999d)
            {
                return val;
            }
            return (val + val1) / 2.0f;
        }
        #endregion

        /// <summary>
        /// Reorders global facepoint values into the cell's face order: slot i takes the facepoint
        /// that GetFPPrev returns for face i relative to this cell.
        /// </summary>
        public float[] GetFPLocalValues(int cIdx, float[] fpGlobalValues)
        {
            var cell = Cells[cIdx];
            float[] tmp = new float[cell.Faces.Count];
            for (int i = 0; i < tmp.Count(); i++)
            {
                int j = i;
                int fIdx = cell.Faces[i];
                var face = Faces[fIdx];
                var fIdx1 = face.GetFPPrev(cIdx);
                tmp[j] = fpGlobalValues[fIdx1];
            }
            return tmp;
        }

        /// <summary>
        /// Vector overload of the same reordering into the cell's face order.
        /// </summary>
        public Vector[] GetFPLocalValues(int cIdx, Vector[] fpGlobalValues)
        {
            var cell = Cells[cIdx];
            Vector[] tmp = new Vector[cell.Faces.Count];
            for (int i = 0; i < tmp.Length; i++)
            {
                int j = i;
                int fIdx = cell.Faces[i];
                var face = Faces[fIdx];
                var fIdx1 = face.GetFPPrev(cIdx);
                tmp[j] = fpGlobalValues[fIdx1];
            }
            return tmp;
        }

        /// <summary>
        /// Reads per-facepoint arrays of local-face values. For face i it takes the slot at that
        /// face's position in its facepoint's face list, so the face must be in that list; IndexOf
        /// returns -1 otherwise, and the index fails.
        /// </summary>
        public float[] GetFPLocalValues(int cIdx, float[][] fpValuesPerCell)
        {
            var cell = Cells[cIdx];
            float[] tmp = new float[cell.Faces.Count];
            for (int i = 0; i < tmp.Length; i++)
            {
                int j = i;
                int fIdx = cell.Faces[i];
                var face = Faces[fIdx];
                var fIdx1 = face.GetFPPrev(cIdx); //fIdx is in face1 FacePt1
                tmp[j] = fpValuesPerCell[fIdx1][FacePoints[fIdx1].Faces.IndexOf(fIdx)];
            }
            return tmp;
        }


        #region GNAT STUFF
        public static bool TEST_INCLUDE_CANDIDATE_FACE_VELS = true;
        #endregion
    }
}
