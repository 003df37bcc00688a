/*
 * Line data view model for SciLineData. Its legend is a LineDataLegendViewModel, and selection is
 * stored on the line data before the renderer series is refreshed.
 */
using System.Windows;
using NLog;
using SciChart.Charting;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Visuals.RenderableSeries;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.Legend;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.LineData
{
    class SciLineDataViewModel : LineDataViewModel
    {
        public SciLineDataViewModel(SciLineData data) : base(data) { }

        public override void UpdateLegend()
        {
            LegendViewModel = new LineDataLegendViewModel(this);
        }

        public override void SetSelected(bool selected)
        {
            // Line data of any other type ignores the request. IsLineSelected is among the ignored
            // property names, so setting it causes no rebuild, and UpdateRendererSeries applies
            // the change instead.
            if (LineData is SciLineData sciLine)
            {
                sciLine.IsLineSelected = selected;
                UpdateRendererSeries();
            }
        }
    }
}
