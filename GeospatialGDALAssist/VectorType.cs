namespace Geospatial.GDALAssist
{
    /// <summary>
    /// The kind of geometry an OGR layer or feature holds, as <see cref="VectorTypeHelpers.Parse"/> maps it.
    /// </summary>
    public enum VectorType
    {
        Unknown,
        None,
        Point,
        PointCollection,
        Line,
        LineCollection,
        Polygon,
        PolygonCollection
    }
}
