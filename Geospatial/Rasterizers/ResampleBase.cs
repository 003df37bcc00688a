using Geospatial.PairedData;
using Utility;
using Utility.Units;
using Geospatial.Vectors;

namespace Geospatial.Rasterizers
{
    // Specifies the logic for combining raster values to form a summary at a cell centroid
    public enum PointWeightScheme
    {
        /// <summary>
        /// Nearest takes one value; the other two weight by one over distance or one over distance
        /// squared.
        /// </summary>
        InverseDistance,
        InverseDistanceSquared,
        Nearest
    }

    // Specifies the way to combine...manipulate...NoDataValues in raster calculations at a cell centroid if some data are missing
    public enum NoDataStrategy
    {
        // Arguments to point calculation functions have NoDataValues treated as zero, affecting dot product weights but not the sum of weights (i.e. does not change the way relative weights are computed)
        TreatAsZero,

        // Recompute the relative weights (sum of weights) so that the sum adds to 1, while the NoDataValues still contribute zero to the weighted average
        RecomputeWeights
    }

    /// <summary>
    /// Names the scheme used for the time shift.
    /// </summary>
    public enum TimeShiftMethod
    {
        McCormack,
        AdvancedMcCormack
    }
}
