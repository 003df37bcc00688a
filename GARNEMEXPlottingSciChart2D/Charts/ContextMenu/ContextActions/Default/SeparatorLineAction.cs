/*
 * A context-menu entry that draws a separator line. It has no name, no tooltip and no action.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;

public class SeparatorLineAction : AbstractPlotContextAction<Separator>
{
    /// <summary>
    /// Equal to int.MinValue, the lowest Index any action can report.
    /// </summary>
    private const int SEPARATOR_INDEX = -2147483648;

    /// <summary>
    /// Passes no context, since the separator never reads one.
    /// </summary>
    public SeparatorLineAction() : base(null)
    {
    }

    public override int Index => SEPARATOR_INDEX;

    public override string Name => "";
    protected override Separator BuildMenuItem(IPlotContext context) => new();
    public override string? Tooltip => null;

    /// <summary>
    /// Does nothing, because a separator cannot be clicked.
    /// </summary>
    public override void ActionPerformed(object sender, System.Windows.RoutedEventArgs e, IPlotContext context)
    {
    }
}
