/*
 * Internal marker for which side, left or right, an edge is on.
 */
namespace Geospatial.Vectors.Clipper.Internals {
    internal enum EdgeSide { esLeft, esRight };
}
