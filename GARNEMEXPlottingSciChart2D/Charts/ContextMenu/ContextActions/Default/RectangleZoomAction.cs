/*
 * Defines the "Zoom In" context-menu entry, which follows the same pattern as PanAction but uses
 * the IsRectangleZoomEnabled flag. It does not override BuildMenuItem, so the base class decides
 * how the item is built.
 */
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

/// <summary>
/// This class defines a zoom action
/// </summary>
public class RectangleZoomAction : GroupableMenuItemPlotAction
{
    #region Constructors

    public RectangleZoomAction(IPlotContext context, ContextMenuGroup group) : base(context, group) { }

    public override string Name => "Zoom In";

    public override string Tooltip => "Rectangular zoom tool";

    #endregion

    #region Actions

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (context.ContextMenuOptions.IsRectangleZoomEnabled)
        {
            // This restores the check that the click just toggled off and returns without running
            // the base action again.
            ControlObj.IsChecked = true;
            return;
        }

        context.ContextMenuOptions.IsRectangleZoomEnabled = true;
        base.ActionPerformed(sender, e, context);
    }

    public override void SetInactive(IPlotContext context)
    {
        // The flag is cleared before the base call, the reverse of PanAction's order.
        context.ContextMenuOptions.IsRectangleZoomEnabled = false;
        base.SetInactive(context);
    }

    public override void ContextMenuIsOpening(IPlotContext context)
    {
        base.ContextMenuIsOpening(context);
        ControlObj.IsChecked = context.ContextMenuOptions.IsRectangleZoomEnabled;
    }

    #endregion
}
