using Utility.Attributes;

namespace Geospatial.Vectors.Topology;

/// <summary>
/// Explicit values skip 1. Keep them fixed, since stored numbers map directly to members.
/// </summary>
public enum PatchType
{
    [EnumDisplayName("Quad")]
    Quad = 0,
    [EnumDisplayName("Triangular")]
    TrianglePaver = 2,// createe on specified vertices or fill the polygon with triangles
    [EnumDisplayName("Cartesian")]
    Cartesian = 3,
    [EnumDisplayName("Empty")]
    Empty = 4
}
