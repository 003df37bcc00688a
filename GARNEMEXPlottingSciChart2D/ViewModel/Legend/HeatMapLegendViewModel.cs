/*
 * Legend entry for heat map data, whose selection state is a plain auto-property that is not tied
 * to any render series.
 */
using System.Windows;
using SciChart.Charting;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.LineData;
using SciChart.Charting.Model.DataSeries;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.Legend
{
    class HeatMapLegendViewModel : LegendViewModel
    {
        private readonly HeatMapDataViewModel _viewModel;
        public HeatMapLegendViewModel(HeatMapDataViewModel heatMapDataViewModel)
        {

        } 
        public override bool IsSelected { get; set; }
    }
}
