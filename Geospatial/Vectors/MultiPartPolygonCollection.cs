namespace Geospatial.Vectors;

using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using Geospatial.IO;
using Utility;
using Utility.Extensions;

/// <summary>
/// Essentially should be a collection of polygons. Misnomer as old implementation eqated polygon collection
/// to multipart polygon. Its recently been expanded to be the collection of a collection
/// but restrictions on how data is stored in PolygonCollection should be retained and strengthened here.
/// </summary>
public class MultiPartPolygonCollection : VectorCollectionBase<PolygonCollection>
{
    /// <summary>
    /// This is the sum of every element's TotalArea, and an empty collection gives 0. VersionXY is
    /// passed to the cache so the sum can be reused while that version stays the same.
    /// </summary>
    public double TotalArea => _areaCache.Get(VersionXY, ComputeArea);

    private double ComputeArea()
    {
        return _elements.Sum(pg => pg.TotalArea);
    }

    private readonly Versioned<double> _areaCache = new();

    public MultiPartPolygonCollection()
    {

    }
    public MultiPartPolygonCollection(PolygonCollection poly) : base(poly)
    {
    }

    public MultiPartPolygonCollection(IEnumerable<PolygonCollection> polygons) : base (polygons)
    {

    }
}
