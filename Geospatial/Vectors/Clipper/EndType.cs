/*
 * Offset end handling: closed polygon or line, or butt, square or round open ends.
 */
namespace Geospatial.Vectors.Clipper {
    public enum EndType { etClosedPolygon, etClosedLine, etOpenButt, etOpenSquare, etOpenRound };
}
