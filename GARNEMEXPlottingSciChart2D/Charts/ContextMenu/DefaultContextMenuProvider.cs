/*
 * Builds a WPF context menu from the registry's actions for a plot context. An action that
 * presents its own control supplies it directly; otherwise a plain MenuItem is made that calls
 * ActionPerformed. Each time the menu opens, every action gets ContextMenuIsOpening so it can
 * refresh its state. The default provider adds nothing to the abstract one.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu
{
    internal abstract class AbstractContextMenuProvider : IContextMenuProvider
    {
        public virtual System.Windows.Controls.ContextMenu GetContextMenu(IPlotContext context)
        {
            if (!context.ContextMenuOptions.ContextMenuEnabled)
            {
                // A disabled menu yields null rather than an empty menu.
                return null;
            }

            System.Windows.Controls.ContextMenu contextMenu = new System.Windows.Controls.ContextMenu();

            List<IPlotAction> defItems = GetDefaultMenuItems(context);
            foreach (IPlotAction w in defItems)
            {
                Control menuItem = BuildMenuItemForAction(w, context);
                contextMenu.Items.Add(menuItem);
            }

            // This handler runs on every opening, not just the first, so checkable items re-read
            // their options each time.
            contextMenu.Opened += delegate{ defItems.ForEach(a => a.ContextMenuIsOpening(context)); };

            return contextMenu;
        }

        protected virtual List<IPlotAction> GetDefaultMenuItems(IPlotContext context)
        {
            return ContextMenuItemRegistry.GetContextMenuItemsForContext(context);
            
        }    

        protected virtual Control BuildMenuItemForAction(IPlotAction action, IPlotContext context)
        {
            Control buildControl = null;
            if (action is IPresenter presenter)
            {
                buildControl = presenter.GetMenuItem();
            }

            // Covers both actions that are not presenters and presenters that return null, giving
            // them an item labelled with Name and no tooltip.
            if (buildControl == null)
            {
                MenuItem mi = new MenuItem { Header = action.Name };

                mi.Click += delegate(object sender, RoutedEventArgs e) { action.ActionPerformed(sender, e, context); };
                buildControl = mi;
            }

            return buildControl;
        }
    }

    internal class DefaultContextMenuProvider : AbstractContextMenuProvider
    {
        public DefaultContextMenuProvider()
        {
        }
    }
}
