/*
 * Cell coverage class: average, wet, dry, or unknown.
 */
using Utility.DataStructures;

namespace Geospatial.Vectors.Rasterizers {
    public enum Coverage { 
        Average,
        Wet,
        Dry,
        Unknown
    }
}
