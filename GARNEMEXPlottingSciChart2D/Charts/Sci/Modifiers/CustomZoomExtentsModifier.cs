using System;

using SciChart.Charting.ChartModifiers;
using SciChart.Core.Utility.Mouse;

using static System.Windows.Input.Key;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;

/// <summary>
/// Resets the zoom with the Escape key only; a double click is left with no zoom at all.
/// </summary>
internal class CustomZoomExtentsModifier : ZoomExtentsModifier
{
    public CustomZoomExtentsModifier()
    {
        // here we choose to own only mouse double click events
        SetValue(ExecuteOnProperty, ExecuteOn.MouseDoubleClick);
    }

    public TimeSpan AnimatedTimeSpan
    {
        get
        {
            if (!IsAnimated)
            {
                return TimeSpan.Zero;
            }

            //Override the SCiChart default of 300 ms so it is more aligned with our ping and zoom.
            var pingerAnimationMilliseconds = 500;

            return TimeSpan.FromMilliseconds(pingerAnimationMilliseconds);
        }
    }

    public override void OnModifierDoubleClick(ModifierMouseArgs e)
    {
        // Override the Scichart default for double click
        // we don't want to auto zoom the axis when the user double clicks because that action also adds/deletes points
        // since we get this event and the add/delete point event as well, we don't want to perform an additional task.

        // we still need to implement this, otherwise it will zoom on double click.
    }
    public override void OnModifierKeyUp(ModifierKeyArgs e)
    {
        base.OnModifierKeyUp(e);

        // Acts on key up, so holding Escape down triggers one reset, not a repeat.
        if (e.Key == Escape)
        {
            PerformZoom();
        }
    }
}
