/*
 * A context-menu action that opens a window showing the chart lines' data as a table. Each
 * instance keeps at most one window open.
 */
using System.Linq;
using System.Windows;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Editors.Data;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

internal class ShowTableAction : MenuItemPlotAction
{
    /// <summary>
    /// Null while no window is open. TableClosed resets it so the next click creates a new window.
    /// </summary>
    private Window _tableWindow;

    public ShowTableAction(IPlotContext context) : base(context)
    {
    }

    public override string Name => "Tabulate ...";

    public override string Tooltip => "Displays a popup window with all of the data in table form.";

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (_tableWindow == null)
        {
            _tableWindow = new Window
            {
                Width = 600,
                Height = 400,
                MinWidth = 480,
                MinHeight = 320
            };

            // Chart-specific table settings only apply when a single chart is defined
            Chart2DContextProvider chartCtx = context as Chart2DContextProvider;

            Chart2DGridView dataGrid = new Chart2DGridView();

            // Uses the chart's title and its collapsed-X setting only when the context holds
            // exactly one chart. Otherwise the window gets the generic "All Charts" title.
            if (chartCtx != null && chartCtx.ChartProvider.SortedChartList.Count() == 1)
            {
                string chartTitle = chartCtx.Chart.ViewModel.ChartTitle ?? "";

                dataGrid.CollapseXAxis = chartCtx.Chart.CollapseTableXValue;

                _tableWindow.Title = chartTitle + " - Table";
            }
            else
            {
                _tableWindow.Title = "All Charts - Table";
            }

            // Only lines of type SciLineData are added; other ChartLines entries are ignored.
            dataGrid.AddLineData(context.ChartLines.OfType<DataModel.SciLineData>(), context.MetaData);

            _tableWindow.Content = dataGrid;
            _tableWindow.Show();
            _tableWindow.Closed += TableClosed;
        }
        else
        {
            // A second click while the window is open brings the existing window forward instead
            // of opening a duplicate.
            _tableWindow.Focus();
        }
    }

    /// <summary>
    /// Unsubscribes before clearing the field so the closed window is not kept attached to this
    /// action.
    /// </summary>
    private void TableClosed(object sender, System.EventArgs e)
    {
        _tableWindow.Closed -= TableClosed;
        _tableWindow = null;
    }
}
