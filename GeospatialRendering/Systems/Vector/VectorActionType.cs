/*
 * The kinds of action on a vector: acquire, delete, redraw, clear or update symbology.
 */
namespace Geospatial.Rendering.Systems.Vector {
    public enum VectorActionType {
        Acquire,
        Delete,
        Redraw,

        Clear,

        UpdateSymbology
    }
}
