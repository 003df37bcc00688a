using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Helpers
{
    /// <summary> This enumeration defines the possible relative positions of a station in relation to a start station and an end station.</summary>
    public enum RelativePosition { Undefined, BeforeA, BetweenAandB, AfterB };
}
