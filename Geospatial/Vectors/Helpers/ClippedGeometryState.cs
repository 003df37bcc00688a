/*
 * Result of clipping geometry: wholly inside, wholly outside, or cut.
 */
namespace Geospatial.Vectors.Helpers {
    public enum ClippedGeometryState {
        FullyInbounds,
        FullyOutOfBounds,
        Clipped
    }
}
