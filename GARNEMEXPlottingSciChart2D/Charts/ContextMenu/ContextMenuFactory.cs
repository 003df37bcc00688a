/*
 * Builds a context menu for a plot through a fresh DefaultContextMenuProvider on each call, and
 * returns null when the context disables the menu.
 */
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu
{
    public static class ContextMenuFactory
    {
        public static System.Windows.Controls.ContextMenu GetContextMenu(IPlotContext context)
        {
            var provider = new DefaultContextMenuProvider();
            return provider.GetContextMenu(context);
        }
    }
        
}
