/*
 * Exposes one Chart2D to context-menu options: its lines and metadata as new lists, a bitmap
 * snapshot, and menu options that act on this chart alone.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts;

using System.Collections.Generic;
using System.Linq;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.SciChart2D.Charts.State;
using SciChart.Charting.Visuals.RenderableSeries;
using SciChart.Core.Extensions;

/// <summary>
/// Allow context menu options to optionally retrieve some chart information such as existing series and chart objects
/// </summary>
internal class Chart2DContextProvider : IPlotContext
{
    public virtual List<LineData> ChartLines
    {
        get
        {
            // A new list on each read, empty without a view model; OfType drops entries that are
            // not LineData.
            return (Chart.ViewModel != null
                ? new List<LineData>(Chart.ViewModel.LineData.OfType<LineData>())
                : new List<LineData>());
        }
    }

    public IContextMenuOptions ContextMenuOptions { get; protected set; }

    public Chart2D Chart { get; }

    public IChartProvider<AbstractChart> ChartProvider { get; protected set; }

    /// <summary>
    /// Copied on each read, so adding to or removing from the result leaves the view model's list
    /// unchanged.
    /// </summary>
    public virtual List<IChartMetaData> MetaData => new(Chart.ViewModel.MetaData);

    public Chart2DContextProvider(Chart2D chart)
    {
        // The lambda captures this chart, so the provider always yields a one-element list, shared
        // by ChartProvider and the state controller.
        Chart2DProvider provider = new(() => new List<Chart2D>() { chart });
        ChartProvider = provider;
        ContextMenuOptions = new Plot2DContextMenuOptions(new Chart2DStateController(provider));
        Chart = chart;
    }

    public System.Windows.Media.Imaging.BitmapSource SaveToBitmapSource()
    {
        return Chart.SaveToBitmapSource();
    }
}
