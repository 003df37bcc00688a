/*
 * Marks a path as subject input or clip input to a clipping operation.
 */
namespace Geospatial.Vectors.Clipper {
    public enum PolyType { Subject, Clip };
}
