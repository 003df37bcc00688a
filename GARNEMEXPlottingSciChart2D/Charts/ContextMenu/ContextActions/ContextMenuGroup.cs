/*
 * Keeps a set of mutually exclusive actions. Each action registers itself here, and when one is
 * chosen, SetActive tells every other member to clear its state while the chosen one, compared by
 * reference, is left alone.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public class ContextMenuGroup
    {

        private readonly List<IGroupablePlotContextAction> _actions = new List<IGroupablePlotContextAction>();
       

        public void RegisterAction(IGroupablePlotContextAction action)
        {
            _actions.Add(action);
        }

        internal void SetActive(IGroupablePlotContextAction panAction, IPlotContext context)
        {
            _actions.ForEach(delegate(IGroupablePlotContextAction a) { if (a != panAction) a.SetInactive(context); });
        }
    }
}
