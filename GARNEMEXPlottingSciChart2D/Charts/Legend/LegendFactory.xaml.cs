using GARNEMEX.Plotting.Core.ViewModel;
using SciChart.Charting.Model.DataSeries;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Legend
{
}
