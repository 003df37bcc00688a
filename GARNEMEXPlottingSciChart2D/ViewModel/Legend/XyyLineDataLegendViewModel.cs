/*
 * Legend entry type for XYY line data; it adds nothing to LineDataLegendViewModel and behaves
 * exactly like it.
 */
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using GARNEMEX.Plotting.Core.ViewModel;
using GARNEMEX.Plotting.SciChart2D.ViewModel.LineData;

namespace GARNEMEX.Plotting.SciChart2D.ViewModel.Legend
{
    class XyyLineDataLegendViewModel : LineDataLegendViewModel
    {
        public XyyLineDataLegendViewModel(SciLineDataViewModel viewModel) : base(viewModel)
        {
        }
    }
}
