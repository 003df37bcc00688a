/*
 * Base for checkable menu actions that belong to a ContextMenuGroup. Each action registers with
 * its group on construction, and a click makes the group uncheck every other member. The clicked
 * item's own check is left to WPF's checkable toggling, and subclasses may override SetInactive to
 * clear more state.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public abstract class GroupableMenuItemPlotAction : MenuItemPlotAction, IGroupablePlotContextAction, IPresenter
    {
        protected ContextMenuGroup Group { get; private set; }

        protected GroupableMenuItemPlotAction(IPlotContext context, ContextMenuGroup group) : base(context)
        {
            Group = group;

            Group.RegisterAction(this);
        }

        protected override MenuItem BuildMenuItem(IPlotContext context)
        {
            MenuItem item = base.BuildMenuItem(context);

            item.IsCheckable = true;

            return item;
        }

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            Group.SetActive(this, context);
        }

        public virtual void SetInactive(IPlotContext context)
        {
            ControlObj.IsChecked = false;
        }
    }
}
