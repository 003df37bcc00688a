/*
 * Symbol shapes are numbered 1 to 18, and None is given 0, the enum's default value, so an unset
 * SymbolType reads as None. The explicit numbers keep each name tied to its value.
 */
namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public enum SymbolType
    {
        Triangle = 1,
        InverseTriangle = 2,
        Cross = 3,
        Square = 4,
        Circle = 5,
        Hourglass = 6,
        Plus = 7,
        Star = 8,
        Asterisk = 9,
        DiamondWithPoint = 10,
        FourDiamonds = 11,
        VerticalQuad = 12,
        HorizontalQuad = 13,
        FourTriangles = 14,
        TwoRectanglesForward = 15,
        TwoRectanglesBackward = 16,
        TriangleWithThreeLines = 17,
        UpArrow = 18,
        None = 0
    }
}
