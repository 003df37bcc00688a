/*
 * Shallow-area handling: normal, or reduce to horizontal.
 */
using Geospatial.Vectors.Meshes;

namespace Geospatial.Vectors.Rasterizers {
    public enum ShallowBehavior {
        Normal,
        ReduceToHorizontal
    }
}
