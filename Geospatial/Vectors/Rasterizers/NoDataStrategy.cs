/*
 * NoData handling: count missing values as zero, or recompute the weights.
 */
namespace Geospatial.Vectors.Rasterizers {
    public enum NoDataStrategy {
        TreatAsZero,
        RecomputeWeights
    }
}
