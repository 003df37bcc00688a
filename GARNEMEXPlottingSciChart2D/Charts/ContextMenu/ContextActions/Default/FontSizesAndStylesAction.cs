/*
 * Menu entry titled for font sizes and styles. It relies on the base rule, so it is valid whenever
 * the context menu is enabled.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class FontSizesAndStylesAction : MenuItemPlotAction
    {
        public FontSizesAndStylesAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Font Sizes and Styles ...";

        public override string Tooltip => "Change the various font sizes and styles of text on the plot";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
        }
    }
}
