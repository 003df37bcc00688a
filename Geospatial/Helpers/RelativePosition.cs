using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Helpers
{
    /// <summary> This enumeration defines the possible relative positions of a station in relation to a start station and an end station.</summary>
    public enum RelativePosition
    {
        Undefined, BeforeA, BetweenAandB, AfterB,
        /// <summary>Same as BeforeA: a foot exactly at A counts as BetweenAandB.</summary>
        OnOrBeforeA = BeforeA,
        /// <summary>Same as AfterB: a foot exactly at B counts as BetweenAandB.</summary>
        OnOrAfterB = AfterB
    };
}
