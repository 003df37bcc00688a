/*
 * Produces the plot actions for a context, and separately reports whether the factory applies to
 * that context at all.
 */
using System.Collections.Generic;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public interface IPlotActionFactory
    {
        bool IsValidForContext(IPlotContext context);
        IEnumerable<IPlotAction> GetActions(IPlotContext context);
    }
}
