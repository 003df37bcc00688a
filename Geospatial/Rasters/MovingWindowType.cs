/*
 * Whether a moving window steps one cell at a time or its full size.
 */
namespace Geospatial.Rasters {
    public enum MovingWindowType {
        MoveOneCell = 0,
        MoveFullWindow = 1,
    }
}
