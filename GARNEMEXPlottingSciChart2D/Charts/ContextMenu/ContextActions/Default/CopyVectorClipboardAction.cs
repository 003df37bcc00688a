/*
 * Menu entry that copies the chart to the clipboard as vector graphics. It keeps the base validity
 * check, so it can be listed for any enabled context, but the click does nothing unless the
 * context is a Chart2DContextProvider.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class CopyVectorClipboardAction : MenuItemPlotAction
    {
        public CopyVectorClipboardAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Copy to Clipboard";

        public override string Tooltip => "Copies the plot as vector graphics to the clipboard.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            if (context is Chart2DContextProvider chart2DContextProvider)
            {
                chart2DContextProvider.Chart.CopyToClipBoardAsVector();
            }
        }
    }
}
