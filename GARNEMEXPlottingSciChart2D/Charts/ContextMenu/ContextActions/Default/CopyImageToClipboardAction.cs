/*
 * Menu entry that copies the chart to the clipboard as a bitmap. It is offered only for a
 * Chart2DContextProvider context with the menu enabled, and the click checks the type again before
 * using its Chart.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class CopyImageToClipboardAction : MenuItemPlotAction
    {
        public CopyImageToClipboardAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Copy to Clipboard";

        public override string Tooltip => "Copies a bitmap of the contextual plot to your clipboard.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            if (context is Chart2DContextProvider chart2DContextProvider)
            {
                chart2DContextProvider.Chart.SaveChartToClipboard();
            }
        }

        public override bool IsValidForContext(IPlotContext context)
        {
            return base.IsValidForContext(context) && context is Chart2DContextProvider;
        }
    }
}
