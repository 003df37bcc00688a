/*
 * Computes water surface elevations for a whole mesh at one instant. The caller fills
 * CellWaterSurfaces, then Build derives a FaceValues entry for each face from the cells and the
 * property tables. From those face values it then computes a per-face elevation at every
 * facepoint.
 */
using System.Threading.Tasks;

namespace Geospatial.Vectors.Meshes;

public class WaterSurfaceMeshInputs
{
    public WaterSurfaceMeshInputs(Mesh mesh, MeshPropertyTables props)
    {
        Mesh = mesh;
        PropertyTables = props;
        if (props == null || props.CellMinimumElevations == null || props.FaceMinimumElevations == null)
        {
            throw new ArgumentNullException("props or some necessary internal buffer.");
        }
        var cBuff = new float[mesh.CellCount];
        CellWaterSurfaces = cBuff;

        var fBuff = new FaceValues[mesh.FaceCount];
        FaceWaterSurfaces = fBuff;

        FacePointWaterSurfaces = new Memory<float>[mesh.FacePointCount];

        {
            // The facepoint buffers are slices of one shared float array, each sized to that
            // facepoint's face count, so slot k of a facepoint's slice pairs with its k-th face.
            int sumFPFaceCount = 0;
            //prepare buffers for all facepoints.
            for (int i = 0; i < mesh.FacePointCount; i++)
            {
                var fp = mesh.FacePoints[i];
                sumFPFaceCount += fp.Faces.Count;
            }
            float[] fp3Buff = new float[sumFPFaceCount];

            int currentOffset = 0;
            for (int i = 0; i < mesh.FacePointCount; i++)
            {
                var fp = mesh.FacePoints[i];
                int count = fp.Faces.Count;
                FacePointWaterSurfaces[i] = new Memory<float>(fp3Buff, currentOffset, count);
                currentOffset += count;
            }
        }
    }

    public void Build()
    {
        // The face pass must finish before the facepoint pass starts, because WSEL_Global reads
        // the face buffer, so the two SmartFor calls run one after the other.
        Utility.Parallel.SmartFor(Mesh.FaceCount, (int start, int finish) =>
        {
            var ws = FaceWaterSurfaces.Span;
            var cs = CellWaterSurfaces.Span;
            var fp = Mesh.MetadataCache;
            for (var i = start;  i <= finish; i++)
            {
                // Each face reads the whole cell buffer, so every cell elevation must be filled
                // before Build runs.
                ws[i] = fp.FaceComputes.WSEL_Adjusted(i, cs, PropertyTables);
            }
        });

        Utility.Parallel.SmartFor(Mesh.FacePointCount, (int start,  int finish) =>
        {
            var ws = FaceWaterSurfaces.Span;
            var fp = Mesh.MetadataCache;
            for (var i = start; i <= finish; i++)
            {
                fp.NodeComputes.WSEL_Global(i, ws, FacePointWaterSurfaces[i].Span);
            }
        });
    }

    public Mesh Mesh { get; set; }
    public MeshPropertyTables PropertyTables { get; set; }

    public Memory<float> CellWaterSurfaces { get; set; }
    public Memory<FaceValues> FaceWaterSurfaces { get; set; }
    public Memory<float>[] FacePointWaterSurfaces { get; set; }
}
