/*
 * Whether an element is created, already existing, or either.
 */
namespace Geospatial.Vectors.MeshTopology {
    public enum ElementMode { 
        CREATE, 
        EXISTING, 
        CREATE_OR_EXISTING }
}
