using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    #region Public Resampling Enums

    /// <summary>
    /// Enumeration representing the Precise Resampling Settings avaialble for end user.
    /// </summary>
    public enum PixelRangeOptions
    {
        /// <summary>
        /// Represents a nearest value resampling using any pixel overlapping with the polygon.
        /// </summary>
        PartialPixelCovered,
        /// <summary>
        /// Represents a nearest resample value using the pixel centers falling within the area requested.
        /// </summary>
        CenterPixelCovered,
        /// <summary>
        /// Represents a precise resmapling where all data inside the polygon must be present to generate
        /// a vaild statistic.
        /// </summary>
        CompletePixelCovered,
        /// <summary>
        /// Every pixel sharing area with the bounds, the bounds first snapped onto the grid lines
        /// they lie within a ten-millionth of a pixel of, so that floating point noise on an edge
        /// that coincides with a grid line adds no row or column. Used to find the part of one
        /// grid that lies inside another grid's bounds.
        /// </summary>
        BoundsContained
    }
    #endregion
}
