/*
 * Shape choices for vector modifications, each carrying a display name, such as "High Ground" for
 * HighGround.
 */
using Utility.Attributes;

namespace Geospatial.Rasters {
    /// <summary>
    /// Values are implicit from zero in declaration order, so inserting a member shifts every later
    /// value.
    /// </summary>
    public enum VectorModShape {
        [EnumDisplayName("Triangle")]
        Triangle,
        [EnumDisplayName("Square")]
        Square,
        [EnumDisplayName("Rectangle")]
        Rectangle,
        [EnumDisplayName("Circle")]
        Circle,
        [EnumDisplayName("Ellipse")]
        Ellipse,
        [EnumDisplayName("High Ground")]
        HighGround,
        [EnumDisplayName("Channel")]
        Channel,
        [EnumDisplayName("Custom")]
        Custom
    }
}
