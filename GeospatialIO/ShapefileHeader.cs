/*
 * Holds the header values of a shapefile and decodes its numeric shape type code into a geometry
 * kind and a set of ordinates. The header stores only the raw code, and ShapeType and
 * ShapeOordinates are recomputed from it on each read. ShapeTypeHelper reads the ones digit as the
 * geometry kind and the tens digit as the ordinate set.
 */
using Geospatial.Vectors;
using System;

namespace Geospatial.IO
{
    public class ShapefileHeader
    {
        public const int ExpectedLength = 100;
        public const int FileCode = 9994;
        public const int Version = 1000;
        public string Filename { get; set; }
        public int ShpTypeCode { get; set; }
        public ShapeType ShapeType => ShapeTypeHelper.GetShapeType(ShpTypeCode);
        public ShapeOordinates ShapeOordinates => ShapeTypeHelper.GetOordinates(ShpTypeCode);
        public long FileLength { get; set; }
        /// <summary>
        /// This starts as the null extent until a caller assigns one.
        /// </summary>
        public Extent CachedExtent { get; set; } = Extent.NullExtent;
    }

    public static class ShapeTypeHelper
    {
        public const int NullShape = 0;
        public const int Point = 1;
        public const int Polyline = 3;
        public const int Polygon = 5;
        public const int Multipoint = 8;
        public const int PointZ = 11;
        public const int PolylineZ = 13;
        public const int PolygonZ = 15;
        public const int MultipointZ = 18;
        public const int PointM = 21;
        public const int PolylineM = 23;
        public const int PolygonM = 25;
        public const int MultipointM = 28;
        public const int Multipatch = 31;
        public static bool IsPointType(int shpType)
        {
            // Multipatch 31 also ends in 1, so it is excluded by its exact value; for example, 21
            // gives 21 % 10 = 1 and counts as a point.
            return shpType % 10 == Point && shpType != Multipatch;
        }

        public static bool IsPolylineType(int shpType)
        {
            return shpType % 10 == Polyline;
        }

        public static bool IsPolygonType(int shpType)
        {
            return shpType % 10 == Polygon;
        }

        public static bool IsMultipointType(int shpType)
        {
            return shpType % 10 == Multipoint;
        }

        public static ShapeType GetShapeType(int shpType)
        {
            if (IsPointType(shpType))
            {
                return ShapeType.Point;
            }
            if (IsPolylineType(shpType))
            {
                return ShapeType.Line;
            }
            if (IsPolygonType(shpType))
            {
                return ShapeType.Polygon;
            }
            if (IsMultipointType(shpType))
            {
                return ShapeType.Multipoint;
            }
            // Null shape 0 matches no kind above and multipatch 31 is excluded from the point kind,
            // so both fall through to Unknown.
            return ShapeType.Unknown;
        }


        /// <summary>
        /// The tens digit picks the ordinates: 0 to 9 are plain XY, 11 to 19 are Z types reported
        /// as XYZM, and 21 to 29 are M types. The values 10 and 20, and anything from 30 up,
        /// including multipatch 31, match none of these.
        /// </summary>
        public static bool IsXY(int shpType) { return shpType < 10; }
        public static bool IsXYZM(int shpType) { return shpType > 10 && shpType < 20; }
        public static bool IsXYM(int shpType) { return shpType > 20 && shpType < 30; }

        /// <summary>
        /// For example, 15 is above 10 and below 20, so it returns XYZM, while 31 fails all three
        /// checks and returns None.
        /// </summary>
        public static ShapeOordinates GetOordinates(int shpType)
        {
            if (IsXY(shpType))
            {
                return ShapeOordinates.XY;
            }
            if (IsXYZM(shpType))
            {
                return ShapeOordinates.XYZM;
            }
            if (IsXYM(shpType))
            {
                return ShapeOordinates.XYM;
            }
            return ShapeOordinates.None;
        }

    }
}
