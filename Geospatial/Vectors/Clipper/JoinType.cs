/*
 * Corner style for joining offset segments: square, round or miter.
 */
namespace Geospatial.Vectors.Clipper {
    public enum JoinType { Square, Round, Miter };
}
