/*
 * Wraps heat map data in the common line view model so the styles editor can list it beside other
 * series, also keeping the same object in a private typed property.
 */
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels.Lines;
using GARNEMEX.Plotting.SciChart2D.ViewModel;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Styles.ViewModels
{
    public class HeatmapDataViewModel : LineDataViewModel
    {
        private IHeatMapData HeatMapData { get; }

        public HeatmapDataViewModel(IHeatMapData lineData) : base(lineData)
        {
            HeatMapData = lineData;
        }
    }
}
