namespace Geospatial.Vectors
{
    /// <summary>A read-only, indexed collection of polygons, as hit tests and layers read it.</summary>
    public interface IReadOnlyPolygonCollection : IReadOnlyVectorCollection<Polygon>
    {
    }

    /// <summary>An editable polygon collection whose segments are spatially indexed.</summary>
    public interface IPolygonCollection : IVectorCollection<Polygon>, IReadOnlyPolygonCollection, ISpatiallyIndexedSegmentCollection
    {
    }

    /// <summary>An editable polyline collection whose segments are spatially indexed.</summary>
    public interface IPolylineCollection : IVectorCollection<Polyline>, ISpatiallyIndexedSegmentCollection
    {
    }
}
