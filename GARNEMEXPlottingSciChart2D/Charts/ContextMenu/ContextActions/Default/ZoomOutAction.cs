/*
 * A context-menu action that zooms a 2D chart out. It is offered only for a Chart2DContextProvider
 * and is enabled only when the chart reports that it can zoom out further.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

public class ZoomOutAction : MenuItemPlotAction
{
    public ZoomOutAction(IPlotContext context) : base(context)
    {
    }

    public override string Name => "Zoom Out";

    public override string Tooltip => "Zooms out 50%";

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (context is Chart2DContextProvider chartCtx)
        {
            chartCtx.Chart.ZoomOut();
        }
    }

    /// <summary>
    /// Refreshes the enabled state each time the menu opens. A context that is not a 2D chart
    /// leaves the state as it was.
    /// </summary>
    public override void ContextMenuIsOpening(IPlotContext context)
    {
        if (context is Chart2DContextProvider chartCtx)
        {
            ControlObj.IsEnabled = chartCtx.Chart.IsZoomOutAvailable();
        }
    }

    /// <summary>
    /// Adds a 2D-chart check to the base rule; ActionPerformed relies on the same cast.
    /// </summary>
    public override bool IsValidForContext(IPlotContext context)
    {
        return base.IsValidForContext(context) && context is Chart2DContextProvider;
    }
}
