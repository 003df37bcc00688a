namespace Geospatial.Vectors.Meshes;

/// <summary>
/// Per-profile water surfaces for a chosen subset of cells, kept sparsely by cell, face and
/// facepoint index; every entry holds ProfileCount values.
/// </summary>
public class VectorMeshTimeSeriesInputs
{
    public Mesh Mesh { get; }
    public MeshPropertyTables PropertyTables { get; }
    public int ProfileCount { get; }
    public Dictionary<int, Memory<float>> CellWaterSurfaces { get; set; }
    public Dictionary<int, Memory<FaceValues>> FaceWaterSurfaces { get; set; }
    /// <summary>
    /// For a facepoint with n faces this holds n * ProfileCount floats. Profile p starts at n * p,
    /// and slot ff pairs with Faces[ff].
    /// </summary>
    public Dictionary<int, Memory<float>> NodeWaterSurfaces { get; set; }

    /// <summary>
    /// This is the n used in the facepoint buffer layout.
    /// </summary>
    public int FacePointSpinnerCount(int fpIdx) => Mesh.FacePoints[fpIdx].Faces.Count;

    public VectorMeshTimeSeriesInputs(Mesh mesh, MeshPropertyTables props, int profileCount)
    {
        if (props == null || props.CellMinimumElevations == null || props.FaceMinimumElevations == null)
        {
            throw new ArgumentNullException("props or some necessary internal buffer.");
        }
        Mesh = mesh;
        PropertyTables = props;
        ProfileCount = profileCount;
        CellWaterSurfaces = new Dictionary<int, Memory<float>>();
        FaceWaterSurfaces = new Dictionary<int, Memory<FaceValues>>();
        NodeWaterSurfaces = new Dictionary<int, Memory<float>>();
    }

    /// <summary>
    /// The callback receives the one-ring cell indices and one buffer per index, in the same order,
    /// and must fill each with ProfileCount values. The buffers are already in CellWaterSurfaces,
    /// so filling them fills the dictionary. Faces and facepoints already present are kept, even if
    /// a later Add replaces a cell buffer.
    /// </summary>
    public void Add(Memory<int> cells, Action<Memory<int>, Memory<float>[]> getCellTimeSeries)
    {
        var cIdxs = cells.Span;

        // Each face is computed at most once. Both of its cells must already be in
        // CellWaterSurfaces, or the lookup throws.
        static void SetupFace(VectorMeshTimeSeriesInputs data, int fIdx)
        {
            if (data.FaceWaterSurfaces.ContainsKey(fIdx))
            {
                return;
            }
            var face = data.Mesh.Faces[fIdx];
            int c = face.cellA;
            var cWse = data.CellWaterSurfaces[c].Span;
            var fWse = new FaceValues[data.ProfileCount];
            // Stored before filling; fWse is the same array, so the loops below write into the
            // dictionary entry.
            data.FaceWaterSurfaces[fIdx] = fWse;
            int cB = face.OtherCell(c);
            // -1 is a boundary face: only side A has a value, and B gets the -9999 marker with no
            // hydraulic connection.
            if (cB == -1)
            {
                for (int i = 0; i < data.ProfileCount; i++)
                {
                    var a = cWse[i];
                    fWse[i] = new FaceValues
                    {
                        ValueA = a,
                        ValueB = -9999.0f,
                        HydraulicConnection = HydraulicConnection.None
                    };
                }
                return;
            }

			var cWseB = data.CellWaterSurfaces[cB].Span;
			
			for (int i = 0; i < data.ProfileCount; i++)
			{
				var a = cWse[i];
				var b = cWseB[i];

				fWse[i] = data.Mesh.MetadataCache.FaceComputes.WSEL_Adjusted(fIdx, a, b, data.PropertyTables);
			}
		}

        // SetupFace reads both cells of every face of the requested cells and of every face around
        // their facepoints, so all of those cells must be in this set.
        var ordered = Mesh.GetOneRingCells(cells).ToArray(); // this won't work with the new virtual Memory classes.
        var adjCWSE = new Memory<float>[ordered.Length];
        for (int i = 0; i < ordered.Length; i++)
        {
            int cIdx = ordered[i];
            var buff = new float[ProfileCount];
            CellWaterSurfaces[cIdx] = buff;
            adjCWSE[i] = buff;
        }
        var aCIdx = ordered.AsMemory();
        getCellTimeSeries(aCIdx, adjCWSE);
        for (var i = 0; i < cIdxs.Length; i++)
        {
            int cIdx = cIdxs[i];
            var cell = Mesh.Cells[cIdx];
            var faceSpan = cell.Faces.Span;
            for (int f = 0; f < faceSpan.Length; f++)
            {
                int fIdx = faceSpan[f];
                SetupFace(this, fIdx);
            }

            //out facepoint ordering isn't meddled with. facepoints are ccw, but faces are cw, so the sampled node values
            //are reversed.

            var fps = Mesh.CellFacePoints(cIdx);
            for (int f = 0; f < faceSpan.Length; f++)
            {
                int fIdx = faceSpan[f];
                // The facepoint before this face for this cell; ContainsKey ensures each facepoint
                // is solved once across all cells and calls.
                int fp = Mesh.Faces[fIdx].GetFPPrev(cIdx);
                if (!NodeWaterSurfaces.ContainsKey(fp))
                {
                    FacePoint fPt = Mesh.FacePoints[fp];
                    var planeReg = new PlanarRegression(fPt.Point);
                    var nBuff = new Memory<float>(new float[fPt.Faces.Count * ProfileCount]);
                    // The loop below depends on -9999 to tell unsolved slots from solved ones.
                    nBuff.Span.Fill(-9999.0f); //should be mostly overwritten anyways, but it doesn't hurt.
                    NodeWaterSurfaces[fp] = nBuff;
                    var fMemBuff = new Memory<FaceValues>[fPt.Faces.Count];
                    for (int ff = 0; ff < fPt.Faces.Count; ff++)
                    {
                        int ffIdx = fPt.Faces[ff];
                        SetupFace(this, ffIdx);
                        fMemBuff[ff] = FaceWaterSurfaces[ffIdx];
                    }

					// faceFull is the read-only copy of this profile's face values; only nwse is
					// written.
					var faceFull = new FaceValues[fPt.Faces.Count];

					//go through each profile, physically setup data, and solve. we're going to mess with the buffers and not recall the original too much, which is a bit of a hazard, but we're well capsuled.
					for (int p = 0; p < ProfileCount; p++)
                    {
                        var nwse = nBuff.Slice(fPt.Faces.Count * p, fPt.Faces.Count).Span;
                        for (int ff = 0; ff < fPt.Faces.Count; ff++)
                        {
                            faceFull[ff] = fMemBuff[ff].Span[p];
                        }

						for (int ff = 0; ff < fPt.Faces.Count; ff++)
                        {
                            int fIdxx = fPt.Faces[ff];
                            var faceVal = fMemBuff[ff].Span[p];
                            if (nwse[ff] != -9999.0f) //we've alread solved this one
                            {
                                continue;
                            }
                            //0     
                            //1   0 //go CCW from this face, and then CW until you hit something that alters the adjacent face values,
                            //2 0 1 //ignoring the first face.
                            //3   1


                            planeReg.Clear();
                            int iter = ff;
                            FaceValues faceVal2;
                            // Walks CCW until a face that is not hydraulically connected, or back
                            // to ff. That face, nStart, bounds the region; ending at ff means
                            // every face is connected.
                            do
                            {
                                iter = fPt.CCWFaceByLocalIndex(iter);
                                faceVal2 = fMemBuff[iter].Span[p];
                            } while (faceVal2.IsHydraulicallyConnected && iter != ff);

                            int fStart = iter;
                            int nStart = fStart;

							//1. go up to the attachment points 
							int jStart = ff;
                            // Walks CW from ff while faces are connected, to find where the region
                            // starts. This ends because iter is a disconnected face.
                            if (jStart != iter)
                            {
                                faceVal2 = fMemBuff[jStart].Span[p];
                                while (faceVal2.IsHydraulicallyConnected)
                                {
                                    jStart = fPt.CWFaceByLocalIndex(jStart);
                                    faceVal2 = fMemBuff[jStart].Span[p];
                                }
                            }
                            fStart = jStart;

                            // 2. begin sampling at this one. this one is outside the region with the constant (unknown) elevation. so, we get this one, and sample it on if it's relevant. note that it could be in
                            // any orientation, and we're setting up for a downstream style vector field, so we need to know what orientation the values are going to relative to the facepoint...
                            // to do that, we go back to the face and check which cell this facepoint is on.
                            //going CW from jStart
                            double newVal;
                            // Visits every face from jStart CCW up to nStart and writes each slot,
                            // so none is revisited. The sampled side is ValueA when the face's fpA
                            // is this facepoint, otherwise ValueB. Values of -9999 are written but
                            // not fitted.
                            int jj = jStart;
                            FaceValues faceVal3;
                            do
                            {
                                int fCCW = fPt.Faces[jj];
                                var faceVal4 = faceFull[jj];
                                if (Mesh.Faces[fCCW].fpA == fp) // beauty
                                {
                                    newVal = faceVal4.ValueA;
                                }
                                else
                                {
                                    newVal = faceVal4.ValueB;
                                }
                                if (newVal != -9999.0d)
                                {
                                    var ccwMidpoint = Mesh.FaceSegment(fCCW).Midpoint();
                                    planeReg.Add(ccwMidpoint, newVal);
                                }
                                nwse[jj] = (float)newVal;
                                jj = fPt.CCWFaceByLocalIndex(jj);
                            } while (jj != nStart);

                            //also need the attached one...
                            //ok what if we're pointing downstream at the attachment point... then we would sample the face upstream which would be unphysical
                            //and downstream of us local value. I'll just make sure it's only sampled if we get it in the reverse direction.
                            //but we could write an equally simple check for it.

                            int fAttach = fPt.Faces[nStart];
                            //now we add the attach point. technically we shouldn't have to check the CL condition, but for the sake of the
                            //special cases, it reduces the amount we muck about with the connection values... because we purely want to sample
                            //the values on the other side of the CL.
                            faceVal3 = faceFull[nStart];
                            // The attachment face is sampled from its other side, and only when it
                            // is not connected.
                            if (!faceVal3.IsHydraulicallyConnected)
                            {
                                if (Mesh.Faces[fAttach].fpA == fp)
                                {
                                    newVal = faceVal3.ValueB;
                                }
                                else
                                {
                                    newVal = faceVal3.ValueA;
                                }
                                if (newVal != -9999.0d)
                                {
                                    var ccwMidpoint = Mesh.FaceSegment(fAttach).Midpoint();
                                    planeReg.Add(ccwMidpoint, newVal);
                                }
                            }

                            // With no valid samples, the slots keep the raw side values written
                            // above, which may be -9999.
                            if (planeReg.Count > 0) // there are cases where z == -9999
                            {
                                float solvedWSE = (float)planeReg.SolveZ();
                                //now we go around, updating the face values for this region... CW.
                                jj = fStart;
                                // The whole region, from fStart CCW up to nStart, gets the one
                                // fitted value.
                                do
                                {
                                    nwse[jj] = solvedWSE;
                                    jj = fPt.CCWFaceByLocalIndex(jj);
                                } while (jj != nStart);
                            }

                            //and now we're done with this one, unless it's an odd-ball case or we went all the way around.
                            //if we had a case with only 1 cell, then we're trivially solved.

                            if (fStart == nStart)
                            {
                                // When fStart equals nStart the walk started at nStart and went
                                // all the way around, so every slot for this profile is already
                                // written.
                                break;
                            }
                        }
                    }
                }
            }
        }
    }
}
