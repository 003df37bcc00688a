namespace Geospatial.Vectors;

using System.Collections.Generic;
using System.Numerics;
using Geospatial.IO;
using Utility;
using Utility.Extensions;
using System.Collections.Concurrent;
using Utility.PortableText;
using Utility.RecordFieldAccess;
using Utility.DataStructures;
using Geospatial.GeometricShapes;

/// <summary>
/// Think of this more as a collection of polylines rather than a multipart polyline
/// </summary>
public class MultiPartPolylineCollection : VectorCollectionBase<PolylineCollection>
{
    /// <summary>
    /// This builds an empty collection. The other constructors pass one PolylineCollection or a
    /// sequence of them to the base.
    /// </summary>
    public MultiPartPolylineCollection()
    {

    }
    public MultiPartPolylineCollection(PolylineCollection poly) : base(poly)
    {
    }

    public MultiPartPolylineCollection(IEnumerable<PolylineCollection> plines) :base (plines)
    {

    }
}
