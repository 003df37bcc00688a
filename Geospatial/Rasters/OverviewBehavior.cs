namespace Geospatial.Rasters {
    /// <summary>
    /// Point that overview generation keeps fixed.
    /// </summary>
    public enum OverviewAnchorPoint { TopLeft = 0, Center = 1 }

    /// <summary>
    /// Picks whether overviews keep the extent and change the cell size, or change the extent, with
    /// the option to always grow or always shrink, or build the full pyramid.
    /// </summary>
    public enum OverviewBehavior {
        ModifyCellsize = 0,
        ModifyExtent = 1,
        ModifyExtentAlwaysGrow = 2,
        ModifyExtentAlwaysShrink = 3,
        /// <summary>Like ModifyExtentAlwaysGrow, with levels down to a single cell.</summary>
        CreateFullPyramid = 4
    }
}
