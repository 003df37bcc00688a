/*
 * Point weighting by inverse distance, inverse distance squared, or nearest point only.
 */
namespace Geospatial.Vectors.Rasterizers {
    public enum PointWeightScheme {
        InverseDistance,
        InverseDistanceSquared,
        Nearest
    }
}
