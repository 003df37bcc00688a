/*
 * Fill rules that decide which winding counts count as inside a polygon.
 */
namespace Geospatial.Vectors.Clipper {
    public enum PolyFillType { EvenOdd, NonZero, Positive, Negative };
}
