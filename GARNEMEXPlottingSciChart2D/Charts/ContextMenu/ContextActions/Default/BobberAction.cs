/*
 * A checkable menu entry that toggles the bobber option in the context's menu options. The check
 * mark is read from that option when the item is built and again each time the menu opens, so
 * changes made elsewhere show up.
 */
using System;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class BobberAction : MenuItemPlotAction
    {
        public BobberAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Point Bobber";

        public override string Tooltip => 
            "Displays a bobber on the nearest point." + Environment.NewLine + 
            "A tooltip with the value will appear after hovering.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            // WPF flips IsChecked itself when a checkable item is clicked, and this line flips the
            // stored option so that both stay in step.
            context.ContextMenuOptions.IsBobberEnabled = !context.ContextMenuOptions.IsBobberEnabled;
        }

        public override void ContextMenuIsOpening(IPlotContext context)
        {
            ControlObj.IsChecked = context.ContextMenuOptions.IsBobberEnabled;
            base.ContextMenuIsOpening(context);
        }

        protected override MenuItem BuildMenuItem(IPlotContext context)
        {
            MenuItem menuItem = base.BuildMenuItem(context);

            menuItem.IsCheckable = true;
            menuItem.IsChecked = context.ContextMenuOptions.IsBobberEnabled;
            
            return menuItem;
        }
    }
}
