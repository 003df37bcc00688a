/*
 * Interpolates transforms by separate dx and dy components, or by angle and magnitude.
 */
namespace Geospatial.Rasters {
    public enum TransformInterpolationScheme { LinearDxDy, AngleAndMagnitude }
}
