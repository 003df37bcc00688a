/*
 * Line data view model for heat map data. It builds a HeatMapLegendViewModel as its legend and
 * does not act on selection requests.
 */
using NLog;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals.PointMarkers;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.Legend;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.Core.ViewModel;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.LineData
{
    class HeatMapDataViewModel : LineDataViewModel
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        public HeatMapDataViewModel(IHeatMapData data) : base(data) { }

        public override void UpdateLegend()
        {
            LegendViewModel = new HeatMapLegendViewModel(this);
        }

        /// <summary>
        /// Selection is not applied to heat maps. The call is only logged at debug level, so the
        /// request remains visible in the logs.
        /// </summary>
        public override void SetSelected(bool selected)
        {
            Logger.Debug("Set Selected called on Heatmap data");
        }
    }
}
