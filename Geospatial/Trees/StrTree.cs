namespace Geospatial.Trees
{
    /// <summary>
    /// Sort-tile-recursive tree, named by the raster time-series files through the alias Rtree;
    /// they call none of its members.
    /// </summary>
    public static class StrTree
    {
    }
}
