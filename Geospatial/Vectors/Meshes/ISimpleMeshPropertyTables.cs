/*
 * Read-only access to per-cell and per-face minimum elevation arrays.
 */
namespace Geospatial.Vectors.Meshes {
    public interface ISimpleMeshPropertyTables {
        float[] CellMinimumElevations { get; }
        float[] FaceMinimumElevations { get; }
    }
}
