/*
 * One plot action for a context menu. It has a name, an index and a tooltip, can check whether it
 * applies to a context, and has callbacks for menu opening and for activation.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public interface IPlotAction
    {
        String Name { get; }

        int Index { get; }

        String Tooltip { get; }

        Boolean IsValidForContext(IPlotContext context);

        void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context);

        void ContextMenuIsOpening(IPlotContext context);
    }
}
