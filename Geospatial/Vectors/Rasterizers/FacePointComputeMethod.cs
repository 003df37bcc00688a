/*
 * Computes face point values by true-velocity weighting or perpendicular least squares.
 */
namespace Geospatial.Vectors.Rasterizers {
    public enum FacePointComputeMethod {
        FaceTrueVelocityWeighted,
        FacePerpLeastSquaresWeighted
    }
}
