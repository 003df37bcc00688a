/*
 * Base for actions shown as a plain MenuItem that takes its header and tooltip from Name and
 * Tooltip.
 */
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public abstract class MenuItemPlotAction : AbstractPlotContextAction<MenuItem>
    {
        protected MenuItemPlotAction(IPlotContext context) : base(context)
        {
        }

        protected override MenuItem BuildMenuItem(IPlotContext context)
        {
            // Name and Tooltip are read during the base constructor, so overrides must not depend
            // on constructor state.
            MenuItem item = new MenuItem { Header = Name, ToolTip = Tooltip };

            item.Click += delegate(object sender, RoutedEventArgs o) { ActionPerformed(sender, o, context); };

            return item;
        }

        public override int Index => 0;
    }
}
