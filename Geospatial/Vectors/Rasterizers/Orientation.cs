/*
 * Whether values are scalar, face-normal, or of unknown orientation.
 */
namespace Geospatial.Vectors.Rasterizers {
    public enum Orientation {
        Scalar,
        Normal,
        Unknown
    }
}
