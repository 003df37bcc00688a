namespace Utility.Developer;

/// <summary>
/// Developer helper functions; Geospatial's PolylineCache imports it with <c>using static</c> and calls none of them yet.
/// </summary>
public static class Functions
{
}
