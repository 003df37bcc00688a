/*
 * Kind of mesh element: cell, face, face point, or unknown.
 */
namespace Geospatial.Vectors {
    public enum MeshElementType {
        Cell,
        Face,
        FacePoint,
        Unknown
    }
}
