using System;
using System.Collections.Concurrent;
using Geospatial.Rasters;
using Utility;
using Geospatial.PairedData;
using Utility.DataStructures;
using Utility.Remoting;

namespace Geospatial.Vectors
{
    #region public enums

    public enum TinExtrapolationMethod
    {
        /// <summary>
        /// With None, points outside the triangulation are not extrapolated.
        /// </summary>
        None,
        NearestSegmentLinear, // interpolate shortest path between nearest 2 points, or returns NoData
        NearestTriangleInverseDistance,  // interpolate nearest triangle to point, or returns NoData
        NearestNeighbor, // takes the nearer end of the nearest perimeter edge, or returns NoData
        /// <summary>
        /// Named by the met-station layer; nothing in this library defines it, so the TIN
        /// interpolators throw NotSupportedException for points outside the triangulation.
        /// </summary>
        MaximumUpstreamElevation,
    }

    /// <summary>
    /// Flag enum for tracking TIN Triangle Vertex Side's and whether the side contains a break or be perimeter.
    /// </summary>
    [Flags]
    public enum TriangleFlags : byte // naturally occuring and/or non-user-defined breaklines are redundant
                                     // say a chunk of breakline got flagged as perimeter...by natural design this means any adjacent tris have side 0 or 1 as perimeter flag
                                     // so then you don't need the cliffs and other natural breaklines flagged, since you would just look for 3 perim elevs there
    {
        None = 0,
        E0Break = 1,                         // track if vertex opposite edge 0 contains a break
        E1Break = 2,                         // track if vertex opposite edge 1 contains a break
        E2Break = 4,                         // track if vertex opposite edge 2 contains a break
        E0Perim = 8,                         // track if vertex opposite edge 0 is on the perimeter
        E1Perim = 16,                        // track if vertex opposite edge 1 is on the perimeter
        E2Perim = 32,                        // track if vertex opposite edge 2 is on the perimeter
        /// <summary>
        /// Deleted triangles keep their slot and are marked with this flag.
        /// </summary>
        Deleted = 64,                        // track if triangle is deleted or not
        /// <summary>
        /// The combined masks test the matching flag groups with one AND.
        /// </summary>
        AnyPerimeter = E0Perim | E1Perim | E2Perim,
        AnyBreakline = E0Break | E1Break | E2Break,
        AnyPerimOrBreak = AnyPerimeter | AnyBreakline
    }
    #endregion
}
