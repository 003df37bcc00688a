/*
 * Internal horizontal direction flag: right-to-left or left-to-right.
 */
namespace Geospatial.Vectors.Clipper.Internals {
    internal enum Direction { dRightToLeft, dLeftToRight };
}
