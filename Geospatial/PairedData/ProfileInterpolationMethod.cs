/*
 * Chooses linear interpolation, or applying a point to its previous or next segment.
 */
namespace Geospatial.PairedData {
    public enum ProfileInterpolationMethod {
        Linear,
        ApplyPointToPreviousSegment,
        ApplyPointToNextSegment
    }
}
