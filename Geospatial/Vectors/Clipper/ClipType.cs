/*
 * Boolean operations that a clipping run applies to subject and clip polygons.
 */
namespace Geospatial.Vectors.Clipper {
    public enum ClipType { Intersection, Union, Difference, Xor };
}
