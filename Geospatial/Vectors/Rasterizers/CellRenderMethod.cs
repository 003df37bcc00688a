/*
 * Draws cells either in a smoothed style or exactly as computed.
 */
namespace Geospatial.Vectors.Rasterizers {
    public enum CellRenderMethod {
        Pretty,
        AsComputed
    }
}
