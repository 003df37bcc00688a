/*
 * Adds a checkable "Select" context-menu entry that turns on point selection and keeps its check
 * mark in step with the shared IsSelectionEnabled option. Clicking while selection is already on
 * only re-checks the item. SetInactive clears the option after base handling. Each time the menu
 * opens, the item is unchecked and disabled if any chart line is heat-map data.
 */
using System;
using System.Windows;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Text;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

public class SelectionToolAction: GroupableMenuItemPlotAction
{
    public override string Tooltip =>
        new StringBuilder("Point selection tool").Append(Environment.NewLine).Append(Environment.NewLine)
            .Append("Note: This can decrease performance").Append(Environment.NewLine)
            .Append("when selecting a large amount of data.").ToString();

    public override int Index => 1;


    public override string Name => "Select";

    public SelectionToolAction(IPlotContext context, ContextMenuGroup group) : 
        base(context, group)
    {
    }

    protected override System.Windows.Controls.MenuItem BuildMenuItem(IPlotContext context)
    {
        var menuItem = base.BuildMenuItem(context);
        menuItem.IsCheckable = true;
        menuItem.IsChecked = context.ContextMenuOptions.IsSelectionEnabled;
        return menuItem;
    }

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (context.ContextMenuOptions.IsSelectionEnabled)
        {
            // A checkable item unchecks itself when clicked, so this restores the mark; clicking
            // again does not turn selection off.
            ControlObj.IsChecked = true;
            return;
        }

        context.ContextMenuOptions.IsSelectionEnabled = true;
        base.ActionPerformed(sender, e, context);
    }
    
    public override void SetInactive(IPlotContext context)
    {
        base.SetInactive(context);
        context.ContextMenuOptions.IsSelectionEnabled = false;
    }

    public override void ContextMenuIsOpening(IPlotContext context)
    {
        base.ContextMenuIsOpening(context);
        if (IsValidForContext(context))
        {
            ControlObj.IsChecked = context.ContextMenuOptions.IsSelectionEnabled;
        }
        else
        {
            ControlObj.IsChecked = false;
            ControlObj.IsEnabled = false;
        }
    }

    public override bool IsValidForContext(IPlotContext context)
    {
        // Starts from the base verdict, so a context the base rejects stays invalid. For example,
        // two plain lines plus one heat map gives false.
        bool isNotHeatMap = base.IsValidForContext(context);
        foreach (var line in context.ChartLines)
        {
            if (line is IHeatMapData)
            {
                isNotHeatMap = false;
                break;
            }
        }

        return isNotHeatMap;
    }
}
