/*
 * Defines the checkable "Pan" entry of a grouped context menu, backed by the IsPanningEnabled flag
 * in the context's menu options. Choosing the entry sets the flag and passes the click to the base
 * class, unless panning is already on. SetInactive clears the flag. ContextMenuIsOpening copies
 * the flag back onto the check mark each time the menu opens, so changes made elsewhere show up.
 */
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Text;
using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

/// <summary>
/// This class defines a pan action
/// </summary>
public class PanAction : GroupableMenuItemPlotAction
{
    #region Properties

    public override int Index => -1;

    public override string Name => "Pan";

    public override string Tooltip
    {
        get
        {
            // The tooltip is the title, an empty line made by the two NewLines, and then the mouse
            // hint.
            StringBuilder toolTip = new StringBuilder("Panning tool");
            toolTip.Append(Environment.NewLine).Append(Environment.NewLine);
            toolTip.Append("(Left click + drag)");
            return toolTip.ToString();
        }
    }

    #endregion

    #region Constructors

    public PanAction(IPlotContext context, ContextMenuGroup group) : base(context, group) { }

    #endregion

    #region Events

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        // A checkable WPF MenuItem toggles itself on click, so a repeat click on an active pan
        // would uncheck it; this resets the check and skips the base action.
        if (context.ContextMenuOptions.IsPanningEnabled)
        {
            ControlObj.IsChecked = true;
        }
        else
        {
            context.ContextMenuOptions.IsPanningEnabled = true;
            base.ActionPerformed(sender, e, context);
        }
    }

    #endregion

    #region Actions

    protected override MenuItem BuildMenuItem(IPlotContext context)
    {
        MenuItem menubutton = base.BuildMenuItem(context);
        menubutton.IsCheckable = true;
        menubutton.IsChecked = (bool)context.ContextMenuOptions.IsPanningEnabled;
        return menubutton;
    }

    public override void SetInactive(IPlotContext context)
    {
        base.SetInactive(context);
        // The base runs first and the flag is cleared after; RectangleZoomAction uses the opposite
        // order.
        context.ContextMenuOptions.IsPanningEnabled = false;
    }

    public override void ContextMenuIsOpening(IPlotContext context)
    {
        base.ContextMenuIsOpening(context);
        // Syncing here keeps the check mark right even if another grouped action switched panning
        // off.
        ControlObj.IsChecked = context.ContextMenuOptions.IsPanningEnabled;
    }

    #endregion
}
