namespace Geospatial.Rendering;

/// <summary>
/// Defines how hit test results should be sorted.
/// </summary>
public enum HitTestSortOrder
{
    /// <summary>
    /// Results will not be sorted.
    /// </summary>
    None = 0,

    /// <summary>
    /// Results will be sorted by distance.
    /// </summary>
    Distance = 1,

    /// <summary>
    /// Results will be sorted by index.
    /// </summary>
    Index = 2
}
