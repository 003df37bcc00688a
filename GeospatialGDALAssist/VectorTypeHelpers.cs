/*
 * Maps an OGR geometry type code to the program's VectorType category, folding the plain, 25D, M
 * and ZM variants of each kind into one value.
 */
using OSGeo.OGR;
#nullable enable

namespace Geospatial.GDALAssist;

public static class VectorTypeHelpers
{
    /// <summary>
    /// Multi types map to the collection categories and single types map to the plain ones; for
    /// example, wkbLineStringZM gives Line and wkbMultiPoint25D gives PointCollection. wkbNone
    /// gives None, and any code not listed, such as a geometry collection, gives Unknown.
    /// </summary>
    public static VectorType Parse(wkbGeometryType type)
    {
        if (type == wkbGeometryType.wkbMultiPolygon || type == wkbGeometryType.wkbMultiPolygon25D ||
            type == wkbGeometryType.wkbMultiPolygonM || type == wkbGeometryType.wkbMultiPolygonZM)
            return VectorType.PolygonCollection;
        if (type == wkbGeometryType.wkbPolygon || type == wkbGeometryType.wkbPolygon25D ||
            type == wkbGeometryType.wkbPolygonM || type == wkbGeometryType.wkbPolygonZM)
            return VectorType.Polygon;
        if (type == wkbGeometryType.wkbMultiLineString || type == wkbGeometryType.wkbMultiLineString25D ||
            type == wkbGeometryType.wkbMultiLineStringM || type == wkbGeometryType.wkbMultiLineStringZM)
            return VectorType.LineCollection;
        if (type == wkbGeometryType.wkbLineString || type == wkbGeometryType.wkbLineString25D ||
            type == wkbGeometryType.wkbLineStringM || type == wkbGeometryType.wkbLineStringZM)
            return VectorType.Line;
        if (type == wkbGeometryType.wkbMultiPoint || type == wkbGeometryType.wkbMultiPoint25D ||
            type == wkbGeometryType.wkbMultiPointM || type == wkbGeometryType.wkbMultiPointZM)
            return VectorType.PointCollection;
        if (type == wkbGeometryType.wkbPoint || type == wkbGeometryType.wkbPoint25D ||
            type == wkbGeometryType.wkbPointM || type == wkbGeometryType.wkbPointZM)
            return VectorType.Point;
        if (type == wkbGeometryType.wkbNone)
            return VectorType.None;
        return VectorType.Unknown;
    }
}
