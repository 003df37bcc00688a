/*
 * Selects how face elevations are derived, with seven options from Average to BenOrUpwind.
 */
namespace Geospatial.Vectors.Meshes {
    public enum FaceElevationMethod {
        Average,
        Max,
        Upwind,
        Ben,
        BenAverage,
        Constant,
        BenOrUpwind
    }
}
