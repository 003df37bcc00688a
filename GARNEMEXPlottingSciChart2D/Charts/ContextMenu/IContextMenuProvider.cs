/*
 * Builds a WPF ContextMenu for a plot context; the full type name is needed because this namespace
 * is also called ContextMenu.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu
{
    public interface IContextMenuProvider
    {
        System.Windows.Controls.ContextMenu GetContextMenu(IPlotContext context);
    }
}
