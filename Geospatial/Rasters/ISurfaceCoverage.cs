using System.Buffers;
using Geospatial.Vectors;

namespace Geospatial.Rasters {
    /// <summary>
    /// Lets a surface report whether it covers an extent, so work on covered areas can stop early.
    /// </summary>
    public interface ISurfaceCoverage {
        /// <summary>
        /// If true, we can use conditional early exit for coverage that is FullyCovered. 
        /// </summary>
        bool IsIndependent { get; set; }
        /// <summary>
        /// Returns If the space is fully covered, or null if unknown.
        /// </summary>
        bool? FullyCovers(Extent ext);
    }
}
