/*
 * Declares two internal enums: a thread-usage choice and a left/right side.
 */
using Geospatial.Vectors;

namespace Geospatial.ConvexHull
{
    /// <summary>
    /// No Flags attribute is set, yet each non-zero member is a distinct bit: 1, 2, 4, 8.
    /// </summary>
    internal enum ConvexHullThreadUsageAvl
    {
        AutoSelect = 0,
        OnlyOne = 1,
        All = 2,
        FixedFour = 4,
        OneOrFour = 8
    }

    /// <summary>
    /// Unknown comes first, so a default Side value is Unknown.
    /// </summary>
    internal enum Side { Unknown, Left, Right }
}
