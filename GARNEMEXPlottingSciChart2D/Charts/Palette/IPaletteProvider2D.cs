using System.Windows.Media;
using GARNEMEX.Plotting.SciChart2D.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Palette
{
    /// <summary>
    /// Gives per-point color overrides.
    /// </summary>
    public interface IPaletteProvider2D
    {
        //dataModelViews should not need to return a nullable for overriding, but the limitation of SciChart forces us to use nullables
        PointMarkerPaletteInfo? OverridePointMarker(SciLineData sciLineData, int index, bool isMetaDataSelected);

        /// <summary>
        /// Receives the computed cell color along with the cell indices and z value.
        /// </summary>
        Color? OverrideHeatMapCellColor(SciLineData sciLineData, int xIndex, int yIndex, System.IComparable zValue, Color cellColor, bool isMetaDataSelected);

        /// <summary>
        /// Null means the stroke color is not overridden.
        /// </summary>
        Color? OverrideStrokeColor(SciLineData sciLineData, int index, bool isMetaDataSelected);

        /// <summary>
        /// Returns a Brush rather than a nullable value.
        /// </summary>
        Brush OverrideFillBrush(SciLineData sciLineData, int index, bool isMetaDataSelected);
    }
}
