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
        CompletePixelCovered
    }
    #endregion
}
