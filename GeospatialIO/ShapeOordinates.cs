/*
 * Which ordinates shapes carry: none, XY, XY with M, or XYZM.
 */
namespace Geospatial.IO
{
    public enum ShapeOordinates
    {
        None,
        XY,
        XYM,
        XYZM
    }
}
