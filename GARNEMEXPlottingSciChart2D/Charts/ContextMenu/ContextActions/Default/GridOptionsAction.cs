/*
 * Menu entry that opens a new, non-modal grid options window on each click. It passes the window
 * the view model of every chart in the provider's sorted chart list, so several such windows can
 * be open at once.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.Editors.Styles.Axis;
using GARNEMEX.Plotting.Core.ViewModel;
using System.Linq;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class GridOptionsAction : MenuItemPlotAction
    {
        public GridOptionsAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Grid Options ...";

        public override string Tooltip => "Grid options";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            new GridOptionsWindow(context.ChartProvider.SortedChartList.Select(chart => chart.ViewModel)).Show();
        }
    }
}
