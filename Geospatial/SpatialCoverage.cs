/*
 * Degree of spatial coverage; None is an alias of NoCoverage, both zero.
 */
namespace Geospatial {
    public enum SpatialCoverage {
        NoCoverage = 0,
        None = NoCoverage,
        PartialCoverage = 1,
        CompleteCoverage = 2
    }
}
