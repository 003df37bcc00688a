/*
 * Bundles what a chart's context menu can reach: the menu options, a provider of charts, the
 * plotted lines and metadata lists, and a bitmap snapshot of the plot.
 */
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using System.Windows.Media.Imaging;

namespace GARNEMEX.Plotting.Core.Charts.ContextMenu
{
    public interface IPlotContext
    {
        IContextMenuOptions ContextMenuOptions { get; }
        IChartProvider<AbstractChart> ChartProvider { get; }  
        List<LineData> ChartLines { get; }
        List<IChartMetaData> MetaData { get; }
        BitmapSource SaveToBitmapSource();
    }
}
