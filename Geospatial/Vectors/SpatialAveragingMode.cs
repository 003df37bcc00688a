/*
 * Averaging modes for spatial values and, separately, for face-point velocities.
 */
namespace Geospatial.Vectors {
    public enum SpatialAveragingMode {
        SimpleAverage,
        PlanarRegression,
    }
    public enum FacepointVelocitySpatialAveragingMode {
        AverageTrueVelocities,
        LeastSquares,
    }
}
