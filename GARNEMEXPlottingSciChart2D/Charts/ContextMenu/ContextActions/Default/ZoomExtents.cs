/*
 * A context-menu action that returns a 2D chart to its full data extents. It is offered only when
 * the context is a Chart2DContextProvider.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Text;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

public class ZoomExtents : MenuItemPlotAction
{
    public ZoomExtents(IPlotContext context) : base(context)
    {
    }

    public override string Name => "Full Plot";

    /// <summary>
    /// The two AppendLine calls put a blank line between the description and the hotkey hint.
    /// </summary>
    public override string Tooltip => new StringBuilder("Return to plot extents")
                  .AppendLine()
                  .AppendLine()
                  .Append("(Hotkey: Escape)")
                  .ToString();

    public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
    {
        if (context is Chart2DContextProvider chartCtx)
        {
            chartCtx.Chart.ZoomToExtents();
        }
    }

    /// <summary>
    /// Adds a 2D-chart check to the base class's rule, since zooming needs Chart.
    /// </summary>
    public override bool IsValidForContext(IPlotContext context)
    {
        return base.IsValidForContext(context) && context is Chart2DContextProvider;
    }
}
