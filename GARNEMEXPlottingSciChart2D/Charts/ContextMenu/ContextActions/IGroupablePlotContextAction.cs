/*
 * A context action that supplies a menu control and can be made inactive for a plot context.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public interface IGroupablePlotContextAction: IPresenter
    {
        void SetInactive(IPlotContext context);
    }
}
