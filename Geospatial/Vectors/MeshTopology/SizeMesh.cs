/*
 * Extends a dynamic mesh with one float scale per node, face and cell, held in lists whose
 * positions match the mesh's own indexes. Each add override appends a zero scale after the base
 * add, and each delete override writes NaN into the slot rather than removing it, so later indexes
 * never shift. The JSON hooks read an optional "scale" property into those lists and write it back
 * out, and ComputeTin feeds the node scales into triangulation.
 */
#region

using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Text.Json.Serialization;

#endregion

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
///     Adds scale information to and provide functionality specific
///     to a DynamicMesh with scale information.
/// </summary>
[JsonConverter(typeof(SizeMeshJsonConverter))]
public class SizeMesh : DynamicMesh
{
    /// <summary>
    /// Parallel to the node, face and cell indexes in turn; new entries start at 0 and deleted ones
    /// hold NaN.
    /// </summary>
    public List<float> NodeScale;
    public List<float> FaceScale;
    public List<float> CellScale;

    /// <summary>
    /// Set by ComputeTin and kept, so the last triangulation stays reachable after the call
    /// returns.
    /// </summary>
    public DynamicTINFactory<FilteredPredicates> DTin;

    public override int AddNode(Point point)
    {
        // The base add runs first and the zero is appended after it, giving the new node a scale
        // entry at the list's end.
        var thisIndex = base.AddNode(point);
        NodeScale.Add(0);
        return thisIndex;
    }

    public override void DeleteNode(int nIdx)
    {
        // NaN marks the slot as deleted; the entry stays so later nodes keep their positions in
        // NodeScale.
        NodeScale[nIdx] = float.NaN;
        base.DeleteNode(nIdx);
    }

    public override int AddFace(int nodeA, int nodeB, int cellA = -99, int cellB = -99)
    {
        var thisIdx = base.AddFace(nodeA, nodeB, cellA, cellB);
        FaceScale.Add(0);
        return thisIdx;
    }

    public override void DeleteFace(int fIdx, bool checkCells = true)
    {
        FaceScale[fIdx] = float.NaN;
        base.DeleteFace(fIdx, checkCells);
    }

    public override int AddCell()
    {
        var thisIdx = base.AddCell();
        CellScale.Add(0);
        return thisIdx;
    }

    public override void DeleteCell(int cIdx)
    {
        CellScale[cIdx] = float.NaN;
        base.DeleteCell(cIdx);
    }

    public SizeMesh(DynamicMesh dMesh) : base(dMesh)
    {
        // Each entity copied from dMesh starts with scale 0, with list lengths taken from the
        // counts the base constructor leaves.
        NodeScale = Enumerable.Repeat(0.0f, NodeCount).ToList();
        FaceScale = Enumerable.Repeat(0.0f, FaceCount).ToList();
        CellScale = Enumerable.Repeat(0.0f, CellCount).ToList();
    }

    public SizeMesh()
    {
        NodeScale = new List<float>();
        FaceScale = new List<float>();
        CellScale = new List<float>();
    }

    public override void UpdateFaceFromJson(int fIdx, JsonElement rec)
    {
        base.UpdateFaceFromJson(fIdx, rec);
        if (rec.TryGetProperty("scale", out var jDouble))
        {
            // The number is read as a double and narrowed to float; when "scale" is absent, the
            // existing value is left unchanged.
            FaceScale[fIdx] = (float)jDouble.GetDouble();
        }
    }

    public override Dictionary<string, object> FaceSimpleRepr(int fIdx)
    {
        var simple = base.FaceSimpleRepr(fIdx);
        simple["scale"] = FaceScale[fIdx];
        return simple;
    }

    public override void UpdateNodeFromJson(int nIdx, JsonElement rec)
    {
        base.UpdateNodeFromJson(nIdx, rec);
        if (rec.TryGetProperty("scale", out var jDouble))
        {
            NodeScale[nIdx] = (float)jDouble.GetDouble();
        }
    }

    public override Dictionary<string, object> NodeSimpleRepr(int nIdx)
    {
        var simple = base.NodeSimpleRepr(nIdx);
        simple["scale"] = NodeScale[nIdx];
        return simple;
    }

    public override void UpdateCellFromJson(int cIdx, JsonElement rec)
    {
        base.UpdateCellFromJson(cIdx, rec);
        if (rec.TryGetProperty("scale", out var jDouble))
        {
            CellScale[cIdx] = (float)jDouble.GetDouble();
        }
    }

    public override Dictionary<string, object> CellSimpleRepr(int cIdx)
    {
        var dictionary = base.CellSimpleRepr(cIdx);
        dictionary["scale"] = CellScale[cIdx];
        return dictionary;
    }

    public static SizeMesh ReadJson(string filename)
    {
        using FileStream openStream = File.OpenRead(filename);
        var simpleRepr = JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(openStream, JsonOptions());
        return FromSimpleRepr(simpleRepr);
    }

    public static SizeMesh FromSimpleRepr(Dictionary<string, JsonElement> simpleRepr)
    {
        var me = new SizeMesh();
        me.UpdateFromJson(simpleRepr);
        return me;
    }

    public virtual Tin ComputeTin(double fillBias,double fillScale)
    {
        //create and add the interior Delaunay Triangle network
        DTin = TriangulateMesh<FilteredPredicates>(n => NodeScale[n]);
        // A fillBias of zero or below skips interior fill, so the returned TIN holds only the
        // triangulated mesh.
        if (fillBias > 0)
        {
            DTin.AddInteriorFill(fillBias,fillScale);
        }
        return DTin.Tin;
    }

    // for type safety in deserialization
    public class SizeMeshJsonConverter : JsonConverter<SizeMesh>
    {
        /// <summary>
        /// Reading always throws; instances are built through ReadJson or FromSimpleRepr instead.
        /// </summary>
        public override SizeMesh Read(
            ref Utf8JsonReader reader,
            Type typeToConvert,
            JsonSerializerOptions options) =>
            throw new JsonException();

        public override void Write(
            Utf8JsonWriter writer,
            SizeMesh obj,
            JsonSerializerOptions options)
        {
            // The mesh is serialized as its simple dictionary form, then written raw into the
            // enclosing JSON output.
            var simple = obj.SimpleRepr();
            var json = JsonSerializer.Serialize(simple, options);
            writer.WriteRawValue(json);
        }
    }
}
