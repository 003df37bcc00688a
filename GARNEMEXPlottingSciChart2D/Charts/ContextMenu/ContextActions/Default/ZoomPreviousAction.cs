/*
 * A context-menu action that returns a 2D chart to its previous zoom state. It is offered only for
 * a Chart2DContextProvider and is enabled only while the chart reports an earlier zoom state to go
 * back to.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

public class ZoomPreviousAction : MenuItemPlotAction
{
    public ZoomPreviousAction(IPlotContext context) : base(context)
    {
    }

    public override string Name => "Zoom Previous";

    public override string Tooltip => "Zooms to the previous point";

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (context is Chart2DContextProvider chartCtx)
        {
            chartCtx.Chart.ZoomToPrevious();
        }
    }

    /// <summary>
    /// Adds a 2D-chart check to the base rule, matching the cast in ActionPerformed.
    /// </summary>
    public override bool IsValidForContext(IPlotContext context)
    {
        return base.IsValidForContext(context) && context is Chart2DContextProvider;
    }

    /// <summary>
    /// Starts from disabled, so a context that is not a 2D chart leaves the item greyed out. The
    /// chart's IsZoomPreviousAvailable result is used otherwise.
    /// </summary>
    public override void ContextMenuIsOpening(IPlotContext context)
    {
        Chart2DContextProvider chartCtx = context as Chart2DContextProvider;
        var isEnabled = false;
        if (chartCtx != null)
        {
            isEnabled = chartCtx.Chart.IsZoomPreviousAvailable();
        }

        ControlObj.IsEnabled = isEnabled;
    }
}
