/*
 * Adds setters for cell and face minimum elevations; new hides the read-only getters.
 */
namespace Geospatial.Vectors.Meshes {
    public interface IMutableSimplePropertyTables : ISimpleMeshPropertyTables {
        new float[] CellMinimumElevations { get; set; }
        new float[] FaceMinimumElevations { get; set; }
    }
}
