using System.Text.Json;
using System.Text.Json.Serialization;

using Geospatial.Vectors.Topology;

namespace Geospatial.Vectors.MeshTopology;

using ArcType = ConceptualMesh.ArcType;

[JsonConverter(typeof(ConceptualMeshJsonConverter))]
public partial class ConceptualMesh : DynamicMesh
{
    /// <summary>
    /// Authoritative geometry, authored or interpolation-directed. Assumed only to keep vertex fixed. Must have obsType defined for equality in 
    /// </summary>
    public List<Polyline> FaceRawLine;

    /// <summary>
    /// Enum defines how discretization is performed
    /// </summary>
    public List<ArcType> FaceType;

    /// <summary>
    /// Final discretized geometry. Can be null or inconsistent with geometry, and should be remade as necessary. SetArcNodesFromSmooth() assigns 
    /// this and the discretization process
    /// </summary>
    public List<Polyline> FaceNodeString;

    /// <summary>
    /// Instructions on discrete node spacing given smoothed geometry
    /// </summary>
    public List<DiscretizeLine> FaceDiscretization;

    /// <summary>
    /// Use smoothed geometry and expand edges PointCollection. Set XY to nodes. If closed ring, use XY or Z trail to close ring
    /// </summary>
    [JsonIgnore]
    public List<Polyline> FaceSmoothLine => FaceRawLine;

    public List<FaceDiscretizationState> FaceNodeState;

    //Compute this after discretization
    public List<Duple<float>> FaceHalfArcAngle;

    public List<MeshRegionMetadata> CellRegionMetadata;

    public override int AddFace(int nodeA, int nodeB, int cellA = -99, int cellB = -99)
    {
        var fIdx = base.AddFace(nodeA, nodeB, cellA, cellB);
        // The slots are added first so SetArcRawFromSimple can index fIdx. Every per-face list
        // must grow in step with the base face count.
        FaceRawLine.Add(null);
        FaceNodeString.Add(null);
        SetArcRawFromSimple(fIdx);
        // Cloned so that editing the node string leaves the raw line unchanged.
        FaceNodeString[fIdx] = FaceRawLine[fIdx].Clone();
        FaceType.Add(ArcType.BOUNDARY);
        FaceDiscretization.Add(null);
        FaceNodeState.Add(FaceDiscretizationState.FREE);
        FaceHalfArcAngle.Add(new Duple<float>(0, 0));
        return fIdx;
    }

    public override void DeleteFace(int fIdx, bool checkCells = true)
    {
        // Slots are reset rather than removed, so face indices stay valid for every parallel list.
        FaceRawLine[fIdx] = null;
        FaceNodeString[fIdx] = null;
        FaceDiscretization[fIdx] = null;
        FaceNodeState[fIdx] = FaceDiscretizationState.FREE;
        FaceType[fIdx] = ArcType.BOUNDARY;
        FaceHalfArcAngle[fIdx] = new Duple<float>(0, 0);
        base.DeleteFace(fIdx, checkCells);
    }

    public override int AddCell()
    {
        var cIdx = base.AddCell();
        CellRegionMetadata.Add(MeshRegionMetadata.NullMetadata());
        return cIdx;
    }

    public override void DeleteCell(int cIdx)
    {
        CellRegionMetadata[cIdx] = MeshRegionMetadata.NullMetadata();
        base.DeleteCell(cIdx);
    }

    /// <summary>
    /// Mesh of many finite elements which represent the connectivity of a site. No cycles.
    /// 
    /// Has unusual features for R2D descriptions: boundary ordering is invarient, allows elastic models amoung rigid quads,
    /// second order relationships with planform expectations are derived from full-edge metadata, no reverse chaining operations
    /// </summary>
    public ConceptualMesh()
    {
        CellRegionMetadata = new();
        FaceRawLine = new List<Polyline>();
        FaceNodeString = new List<Polyline>();
        FaceType = new List<ArcType>();
        FaceDiscretization = new List<DiscretizeLine>();
        FaceNodeState = new List<FaceDiscretizationState>();
        FaceHalfArcAngle = new List<Duple<float>>();
    }

    /// <summary>
    /// Initialize additional ocnceptualMesh features. 
    /// </summary>
    /// <param name="dMesh"></param>
    public ConceptualMesh(DynamicMesh dMesh) : base(dMesh)
    {
        CellRegionMetadata = Enumerable.Repeat(MeshRegionMetadata.NullMetadata(), CellCount).ToList();

        FaceRawLine = Enumerable.Repeat<Polyline?>(null, FaceCount).ToList();
        FaceNodeString = Enumerable.Repeat<Polyline?>(null, FaceCount).ToList();
        FaceType = Enumerable.Repeat(ArcType.BOUNDARY, FaceCount).ToList();
        FaceDiscretization = Enumerable.Repeat<DiscretizeLine?>(null, FaceCount).ToList();
        FaceNodeState = Enumerable.Repeat(FaceDiscretizationState.FREE, FaceCount).ToList();
        FaceHalfArcAngle = Enumerable.Repeat(new Duple<float>(0, 0), FaceCount).ToList();
    }

    public override void UpdateCellFromJson(int cIdx, JsonElement rec)
    {
        base.UpdateCellFromJson(cIdx, rec);

        if (rec.TryGetProperty("regionMetadata", out var patchType))
        {
            var metadata = CellRegionMetadata[cIdx];
            metadata.PatchType = patchType.ValueKind == JsonValueKind.String ? Enum.Parse<PatchType>(patchType.GetString()!) : (PatchType)patchType.GetInt32();
            CellRegionMetadata[cIdx] = metadata;
        }
    }

    public override Dictionary<string, dynamic> CellSimpleRepr(int cIdx)
    {
        var repr = base.CellSimpleRepr(cIdx);
        repr["regionMetadata"] = CellRegionMetadata[cIdx].PatchType;
        return repr;
    }

    public override void UpdateFaceFromJson(int fIdx, JsonElement rec)
    {
        base.UpdateFaceFromJson(fIdx, rec);

        if (rec.TryGetProperty("nodeStringXY", out var nodeString))
        {
            FaceNodeString[fIdx] = DeserializePolyline(nodeString);
        }

        // Raw geometry is read only from an array, so a null value leaves the current raw line.
        if (rec.TryGetProperty("rawStringXY", out var rawString) && rawString.ValueKind == JsonValueKind.Array)
        {
            FaceRawLine[fIdx] = DeserializePolyline(rawString);
        }

        if (rec.TryGetProperty("faceType", out var faceType))
        {
            // faceType is accepted as an enum name or an integer. It is written as an integer.
            if (faceType.ValueKind == JsonValueKind.String)
                FaceType[fIdx] = Enum.Parse<ArcType>(faceType.GetString()!);
            else
                FaceType[fIdx] = (ArcType)faceType.GetInt32();
        }

        if (rec.TryGetProperty("faceDiscretization", out var discretization) && discretization.ValueKind == JsonValueKind.Object)
        {
            var values = discretization.Deserialize<Dictionary<string, double>>(JsonOptions());
            FaceDiscretization[fIdx] = new DiscretizeLine((int)values["count"], values["bias"]);
            if (values.TryGetValue("lengthScale", out var lengthScale))
                FaceDiscretization[fIdx].lengthScale = lengthScale;
        }

        if (rec.TryGetProperty("faceNodeState", out var nodeState))
            FaceNodeState[fIdx] = (FaceDiscretizationState)nodeState.GetInt32();

        if (rec.TryGetProperty("faceHalfArcAngle", out var halfArcAngle))
            FaceHalfArcAngle[fIdx] = halfArcAngle.Deserialize<List<float>>(JsonOptions());
    }

    public override Dictionary<string, dynamic> FaceSimpleRepr(int fIdx)
    {
        var faceRepr = base.FaceSimpleRepr(fIdx);

        faceRepr["nodeStringXY"] = SerializePolyline(FaceNodeString[fIdx]);
        faceRepr["rawStringXY"] = SerializePolyline(FaceRawLine[fIdx]);
        faceRepr["faceType"] = (int)FaceType[fIdx];
        faceRepr["faceDiscretization"] = FaceDiscretization[fIdx]?.Serialize();
        faceRepr["faceNodeState"] = (int)FaceNodeState[fIdx];
        faceRepr["faceHalfArcAngle"] = FaceHalfArcAngle[fIdx].ToArray();

        return faceRepr;
    }

    public class ConceptualMeshJsonConverter : JsonConverter<ConceptualMesh>
    {
        public override ConceptualMesh Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
        {
            // Reading through the converter always throws. Meshes are loaded with ReadJson or
            // FromSimpleRepr instead.
            throw new JsonException();
        }

        public override void Write(Utf8JsonWriter writer, ConceptualMesh obj, JsonSerializerOptions options)
        {
            var serial = obj.SimpleRepr();
            var serialString = JsonSerializer.Serialize(serial, options);
            // The simple representation is serialized with the same options and written raw in
            // place of the object.
            writer.WriteRawValue(serialString);
        }
    }

    public enum ArcType
    {
        BOUNDARY,
        BREAKLINE,
        CENTERLINE,
        BANK
    }
}
