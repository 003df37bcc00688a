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
        Multipoint,
        /// <summary>
        /// The shape type code (0) of a null record in a .shp file.
        /// </summary>
        Null = 0
    }
}
