/*
 * Holds a shared static list of action factories, starting with the default one. It gathers the
 * actions of every factory that is valid for a given context, in registration order.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions;
using GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default;


namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu
{
    public static class ContextMenuItemRegistry
    {
        private static List<IPlotActionFactory> _actionFactories;

        static ContextMenuItemRegistry()
        {
            _actionFactories = new List<IPlotActionFactory>();
            _actionFactories.Add(new DefaultPlotActionFactory());
        }

        public static void RegisterActionFactory(IPlotActionFactory factory)
        {
            // Duplicates by Equals are ignored, so each factory is asked at most once per menu.
            if (!_actionFactories.Contains(factory))
            {
                _actionFactories.Add(factory);
            }
        }

        public static void UnRegisterActionFactory(IPlotActionFactory factory)
        {
            // Removing an unregistered factory does nothing, and the default factory can be
            // removed like any other.
            if (_actionFactories.Contains(factory))
            {
                _actionFactories.Remove(factory);
            }
        }

        public static List<IPlotAction> GetContextMenuItemsForContext(IPlotContext context)
        {
            List<IPlotAction> list = new List<IPlotAction>();
            foreach (IPlotActionFactory actionFactory in _actionFactories)
            {
                if (actionFactory.IsValidForContext(context))
                {
                    // Factory order decides item order: default actions come first, then those of
                    // later registrations. Each action is filtered by its own IsValidForContext.
                    var actions = actionFactory.GetActions(context).Where(a => a.IsValidForContext(context));
                    list.AddRange(actions);
                }
            }

            return list;
        }
    }
}
