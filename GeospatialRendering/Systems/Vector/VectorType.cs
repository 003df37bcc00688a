namespace Geospatial.Rendering.Systems.Vector;

/// <summary>
/// The explicit values 0 to 5 let the type be stored as an integer; keep them stable.
/// </summary>
public enum VectorType {
    Point = 0,
    Segment = 1,
    Line = 2,
    Polygon = 3,

    /// <summary>
    /// Filled polygon with holes, represented by a list of points, with the part in the list representing the length
    /// </summary>
    ComplexPolygon = 4,

    /// <summary>
    /// Label text
    /// </summary>
    Text = 5
}
