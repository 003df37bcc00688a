/*
 * Base for context-menu actions that own one WPF control. The constructor builds it once through
 * BuildMenuItem, GetMenuItem returns that same instance, and derived classes supply the name,
 * tooltip, index and click behaviour. By default an action counts as valid only while the
 * context's menu is enabled.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public abstract class AbstractPlotContextAction<C> : IPlotAction, IPresenter where C : Control
    {

        protected C ControlObj { get; private set; }

        protected AbstractPlotContextAction(IPlotContext context)
        {
            // This runs before any derived constructor body, so BuildMenuItem overrides see
            // derived fields still unset.
            ControlObj = BuildMenuItem(context);
        }

        public virtual Control GetMenuItem()
        {
            return ControlObj;
        }

        public virtual bool IsValidForContext(IPlotContext context)
        {
            return context.ContextMenuOptions.ContextMenuEnabled;
        }

        public virtual void ContextMenuIsOpening(IPlotContext context)
        {
        }

        public abstract int Index { get; }
        public abstract string Name { get; }
        public abstract string Tooltip { get; }

        public abstract void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context);

        protected abstract C BuildMenuItem(IPlotContext context);
       
    }
}
