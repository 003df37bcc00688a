/*
 * A rubber-band zoom that, after a left-button zoom finishes, switches the shared plot context
 * back to panning and turns rectangle zoom off.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

using SciChart.Charting.ChartModifiers;
using SciChart.Core.Utility.Mouse;

using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;

internal class CustomRectangleZoomModifier : RubberBandXyZoomModifier
{
    public IPlotContext Context { get; set; }

    [Obsolete("Used for XML Serialization")]
    public CustomRectangleZoomModifier() { }

    public CustomRectangleZoomModifier(IPlotContext context)
    {
        Context = context;
    }

    public override void OnModifierMouseUp(ModifierMouseArgs e)
    {
        base.OnModifierMouseUp(e);

        //allow zoom if left click mouse zoom is on
        if (MatchesExecuteOn(e.MouseButtons, ExecuteOn.MouseLeftButton))
        {
            // BeginInvoke queues the switch, so it runs after the current mouse-up handling has
            // finished instead of during it.
            Dispatcher.BeginInvoke(() =>
            {
                // switch back to panning once the zoom is done
                Context.ContextMenuOptions.IsPanningEnabled = true;
                Context.ContextMenuOptions.IsRectangleZoomEnabled = false;
            });
        }
    }
}
