/*
 * Serializes a Tin to JSON but cannot read one back. The write path copies the tin's nodes and
 * triangles into a DynamicMesh and takes that mesh's dictionary form. It then tags each cell with
 * a triangle state and adds Z and M to each node when the tin tracks them. Finally it writes the
 * serialized dictionary as a raw value.
 */
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Geospatial.Vectors.MeshTopology;
public class TinJsonConverter : JsonConverter<Tin>
{
    public override Tin Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
    {
        throw new NotSupportedException("Reading a Tin from JSON is not supported.");
    }

    public override void Write(Utf8JsonWriter writer, Tin tin, JsonSerializerOptions options)
    {
        DynamicMesh mesh = new DynamicMesh();
        for (int n = 0; n < tin.Count; n++)
        {
            int nDx = mesh.AddNode(tin[n]);
        }
        // Every triangle, deleted or not, becomes a cell, because the state loop below relies on
        // cells[s] being the cell made from triangle s.
        for (int t = 0; t < tin.TriangleDefinition.Count; t++)
        {
            TriangleDefinition tri = tin.TriangleDefinition[t];
            int idx = mesh.AddCell();
            mesh.SetCellNodes(idx, [tri.p0, tri.p1, tri.p2], ElementMode.CREATE_OR_EXISTING);
        }
        Dictionary<string, object> simpleRepr = mesh.SimpleRepr();
        List<Dictionary<string, object>> cells = (List<Dictionary<string, object>>)simpleRepr["Cells"];
        for (int s = 0; s < tin.TriangleDefinition.Count; s++)
        {
            TriangleDefinition tri = tin.TriangleDefinition[s];
            // Deleted triangles are tagged EXTERNAL so readers can drop them; all others are
            // INTERNAL.
            TrianglePaver.TriState state = tri.IsDeleted ? TrianglePaver.TriState.EXTERNAL : TrianglePaver.TriState.INTERNAL;
            cells[s]["state"] = state;
        }
        List<Dictionary<string, object>> simpleRepNodes = (List<Dictionary<string, object>>)simpleRepr["Nodes"];
        // Z and M keys are added only when the tin tracks them, so untracked values are left out
        // of the node entries.
        if (tin.HasZ || tin.HasM)
        {
            for (int p = 0; p < tin.PointCount; p++)
            {
                if (tin.HasZ)
                {
                    simpleRepNodes[p]["Z"] = tin.Z[p];
                }
                if (tin.HasM)
                {
                    simpleRepNodes[p]["M"] = tin.M[p];
                }
            }
        }
        // The dictionary is serialized separately with the caller's options, and the resulting
        // text is written raw as this value.
        var formattedJson = JsonSerializer.Serialize(simpleRepr, options);
        writer.WriteRawValue(formattedJson);
    }
}
