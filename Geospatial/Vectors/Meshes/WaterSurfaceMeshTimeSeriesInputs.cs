/*
 * Builds water-surface time series lazily for chosen cells and caches the results by index in
 * three dictionaries. Add asks a callback for cell series over the one-ring around the requested
 * cells. It then ensures face values for each requested cell's faces and solves per-face
 * elevations at each previous facepoint of those faces, one profile at a time. Cached faces and
 * facepoints are reused on later Add calls, while one-ring cells get fresh buffers on each call.
 */
namespace Geospatial.Vectors.Meshes;

public class WaterSurfaceMeshTimeSeriesInputs
{
    public Mesh Mesh { get; }
    public MeshPropertyTables PropertyTables { get; }
    public int ProfileCount { get; }
    public Dictionary<int, Memory<float>> CellWaterSurfaces { get; set; }
    public Dictionary<int, Memory<FaceValues>> FaceWaterSurfaces { get; set; }
    public Dictionary<int, Memory<float>> NodeWaterSurfaces { get; set; }

    public int FacePointSpinnerCount(int fpIdx) => Mesh.FacePoints[fpIdx].Faces.Count;

    public WaterSurfaceMeshTimeSeriesInputs(Mesh mesh, MeshPropertyTables props, int profileCount)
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

    public void Add(Memory<int> cells, Action<Memory<int>, Memory<float>[]> getCellTimeSeries)
    {
        var cIdxs = cells.Span;

        var hc = Mesh.MetadataCache;
        var ordered = Mesh.GetOneRingCells(cells).ToArray(); // this won't work with the new virtual Memory classes.

        // Allocates one buffer of ProfileCount floats per one-ring cell, stores it in the
        // dictionary and passes it to the callback in the same order as ordered, so the callback's
        // writes land directly in the cache.
        var adjCWSE = new Memory<float>[ordered.Length];
        for (int i = 0; i < ordered.Length; i++)
        {
            int cIdx = ordered[i];
            var buff = new float[ProfileCount];
            CellWaterSurfaces[cIdx] = buff;
            adjCWSE[i] = buff;
        }
        getCellTimeSeries(ordered, adjCWSE);
        for (int i = 0; i < cIdxs.Length; i++)
        {
            int cIdx = cIdxs[i];
            var cell = Mesh.Cells[cIdx];
            var faceSpan = cell.Faces.Span;
            for (int f = 0; f < faceSpan.Length; f++)
            {
                int fIdx = faceSpan[f];
                EnsureFace(fIdx);
            }

            //our facepoint ordering isn't meddled with. facepoints are ccw, but faces are cw, so the sampled node values
            //are reversed.

            var fps = Mesh.CellFacePoints(cIdx);
            for (int f = 0; f < faceSpan.Length; f++)
            {
                int fIdx = faceSpan[f];
                int fp = Mesh.Faces[fIdx].GetFPPrev(cIdx);
                if (!NodeWaterSurfaces.ContainsKey(fp))
                {
                    var fPt = Mesh.FacePoints[fp];
                    // Profile-major layout: profile p takes face-count floats starting at
                    // faceCount * p. For example, 4 faces and 3 profiles give 12 floats, with
                    // profile 2 at indices 8 to 11.
                    var nBuff = new Memory<float>(new float[fPt.Faces.Count * ProfileCount ]);
                    nBuff.Span.Fill(-9999.0f); //should be mostly overwritten anyways, but it doesn't hurt.
                    NodeWaterSurfaces[fp] = nBuff;
                    var fMemBuff = new Memory<FaceValues>[fPt.Faces.Count];
                    for (int ff = 0; ff < fPt.Faces.Count; ff++)
                    {
                        int ffIdx = fPt.Faces[ff];
                        EnsureFace(ffIdx);
                        fMemBuff[ff] = FaceWaterSurfaces[ffIdx];
                    }

                    // A scratch row reused for each profile: it collects the values of every face
                    // around the facepoint, in the facepoint's face order, before WSEL_Local
                    // writes that profile's slice.
                    var faceBuff = new FaceValues[fPt.Faces.Count];
                    for (int p = 0; p < ProfileCount; p++)
                    {
                        var nwse = nBuff.Slice(fPt.Faces.Count * p, fPt.Faces.Count).Span;
                        for (int ff = 0; ff < fPt.Faces.Count; ff++)
                        {
                            faceBuff[ff] = fMemBuff[ff].Span[p];
                        }

                        hc.NodeComputes.WSEL_Local(fp, faceBuff, nwse);
                    }
                }
            }
        }
    }

    /// <summary>
    /// Creates a face's per-profile FaceValues only once. Both adjacent cells' series must already
    /// be in CellWaterSurfaces, or the dictionary lookups throw.
    /// </summary>
    private void EnsureFace(int fIdx)
    {
        if (FaceWaterSurfaces.ContainsKey(fIdx))
        {
            return;
        }
        var hc = Mesh.MetadataCache;
        var face = Mesh.Faces[fIdx];
        int c = face.cellA;
        var cWse = CellWaterSurfaces[c].Span;
        var fWse = new FaceValues[ProfileCount];
        // The array goes into the dictionary before it is filled; the loops below fill it in
        // place.
        FaceWaterSurfaces[fIdx] = fWse;
        int cB = face.OtherCell(c);
        // A face with no second cell keeps cellA's elevation as ValueA, marks ValueB with -9999
        // and has no hydraulic connection.
        if (cB == -1)
        {
            for (int i = 0; i < ProfileCount; i++)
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

        var cWseB = CellWaterSurfaces[cB].Span;

        for (int i = 0; i < ProfileCount; i++)
        {
            var a = cWse[i];
            var b = cWseB[i];

            fWse[i] = hc.FaceComputes.WSEL_Adjusted(fIdx, a, b, PropertyTables);
        }
    }
}
