namespace Geospatial.IO
{
    /// <summary>
    /// Kind of geometry held by a shape.
    /// </summary>
    public enum ShapeType
    {
        Unknown,
        Point,
        Line,
        Polygon,
        Multipoint
    }
}
