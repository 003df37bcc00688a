namespace Geospatial.Vectors;

using System.Collections.Generic;

/// <summary>
/// A collection of multipoints, one PointCollection per feature (as a multipoint shapefile holds them).
/// </summary>
public class MultiPointCollection : VectorCollectionBase<PointCollection>
{
    public MultiPointCollection(IEnumerable<PointCollection> multipoints) : base(multipoints)
    {
    }
}
